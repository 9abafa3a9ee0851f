/*
 * Exception types raised around code and libraries: a typed-argument error, a general code error,
 * a general library error with subclasses for code that already exists or is missing, and a
 * permission error. Each only forwards a message, which is built here for the argument and
 * library-specific cases.
 */
using System;

namespace Rhino.Runtime.Code
{
  public class ArgumentTypeException : ArgumentException
  {
    public ArgumentTypeException(string name, Type type)
      : base($"{name} must be of type {type}")
    {
    }
  }

  public class CodeException : Exception
  {
    public CodeException() { }

    public CodeException(string message)
      : base(message) { }

    public CodeException(string message, Exception inner)
      : base(message, inner) { }
  }

  public class LibraryCodeExistsException : LibraryException
  {
    /// <summary>
    /// The message embeds the code's ToString, which for a Template is its quoted title or id,
    /// followed by its Uri when set.
    /// </summary>
    public LibraryCodeExistsException(ICode code)
      : base($"Code {code} already exists")
    {
    }
  }

  public class LibraryCodeMissingException : LibraryException
  {
    public LibraryCodeMissingException(Guid id)
      : base($"Code with id \"{id}\" does not exist")
    {
    }
  }

  public class LibraryException : Exception
  {
    public LibraryException() { }

    public LibraryException(string message)
      : base(message) { }

    public LibraryException(string message, Exception inner)
      : base(message, inner) { }
  }

  public class NotPermittedException : Exception
  {
    public NotPermittedException() { }

    public NotPermittedException(string message)
      : base(message) { }

    public NotPermittedException(string message, Exception inner)
      : base(message, inner) { }
  }
}
