/*
 * Exception for changing text that is read-only; the parameterless form supplies a default
 * message, the others pass message and inner exception through.
 */
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;

using System;

namespace Rhino.Runtime.Code
{
  public class ReadOnlyTextException : Exception
  {
    public ReadOnlyTextException()
      : base("Text is readonly")
    {
    }

    public ReadOnlyTextException(string message)
      : base(message)
    {
    }

    public ReadOnlyTextException(string message, Exception inner)
      : base(message, inner)
    {
    }
  }
}
