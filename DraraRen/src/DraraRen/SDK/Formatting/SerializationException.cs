using System;

namespace DraraRen.SDK.Formatting
{
  /// <summary>
  /// An exception that is thrown when a serialization fails.
  /// </summary>
  public class SerializationException :ArgumentException
  {
    /// <summary>
    /// Only code in this assembly can raise it; callers can catch it as an ArgumentException.
    /// </summary>
    internal SerializationException(string message, Exception innerException)
      : base(message, innerException){}
  }
}
