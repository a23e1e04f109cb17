using System.Collections.Generic;

namespace PridaDex {
  /// <summary>
  /// List of strings
  /// </summary>
  public class StringList : List<string> {
  }
}
