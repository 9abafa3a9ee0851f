using System;

namespace Rhino.Runtime.Code.Registry
{
  /// <summary>
  /// Exception for Pardi Registry errors.
  /// </summary>
  public class AlreadyRegisteredException : RegistryException
  {
    /// <summary>
    /// Constructs a new exception with a specific <paramref name="message"/>
    /// </summary>
    /// <param name="message"></param>
    public AlreadyRegisteredException(string message) : base(message)
    {
    }
  }

  /// <summary>
  /// Exception for Pardi Registry errors.
  /// </summary>
  public class RegistryException : Exception
  {
    /// <summary>
    /// Constructs a new exception.
    /// </summary>
    public RegistryException() { }

    /// <summary>
    /// Constructs a new exception with a specific <paramref name="message"/>
    /// </summary>
    /// <param name="message"></param>
    public RegistryException(string message) : base(message) { }

    /// <summary>
    /// Constructs a new exception with a specific <paramref name="message"/> and an <paramref name="inner"/>
    /// exception that inspired this exception.
    /// </summary>
    /// <param name="message"></param>
    /// <param name="inner"></param>
    public RegistryException(string message, Exception inner) : base(message, inner) { }
  }
}
