using System.Collections.Generic;

namespace PridaDex {
  /// <summary>
  /// Dictionary (key/value) containing custom fields to add to the exception report
  /// </summary>
  public class FieldList : Dictionary<string, string> {
  }
}
