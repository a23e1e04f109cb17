namespace PridaDex
{
  using System;
  using System.Runtime.Serialization;
  using System.Security.Permissions;

  /// <summary>
  /// Represents the errors processed in the <see cref="EurekaClientSocket"/> class. 
  /// </summary>
  [Serializable]
  public class EurekaSocketException : Exception
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="EurekaSocketException"/> class.
    /// </summary>
    public EurekaSocketException() { }

    /// <summary>
    /// Initializes a new instance of the <see cref="EurekaSocketException"/> class
    /// with a specified error message.
    /// </summary>
    /// <param name="message">The message that describes the error. </param>
    public EurekaSocketException(string message)
      : base(message) { }

    /// <summary>
    /// Initializes a new instance of the <see cref="EurekaSocketException"/> class
    /// with a specified error message with
    /// a reference to the inner exception that is the cause of this exception .
    /// </summary>
    /// <param name="message">The message that describes the error. </param>
    /// <param name="cause">The exception that is the cause of the current exception.</param>
    public EurekaSocketException(string message,
      Exception cause) : base(message, cause) { }

    /// <summary>
    /// Initializes a new instance of the <see cref="EurekaSocketException"/> class with the specified
    /// values derived from the specified
    /// <see cref="SerializationInfo"/>/<see cref="StreamingContext"/>.
    /// </summary>
    /// <param name="info">
    /// The <see cref="SerializationInfo"/> that holds the serialized object data.
    /// </param>
    /// <param name="context">
    /// The <see cref="StreamingContext"/> that contains contextual information about the source.
    /// </param>
    protected EurekaSocketException(SerializationInfo info,
      StreamingContext context) : base(info, context) { }
  }
}
