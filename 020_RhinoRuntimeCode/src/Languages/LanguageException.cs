/*
 * Base exception for language errors, forwarding message and inner exception to Exception.
 */
using System;

namespace Rhino.Runtime.Code.Languages
{
  public class LanguageException : Exception
  {
    public LanguageException() { }
    public LanguageException(string message) : base(message) { }
    public LanguageException(string message, Exception inner) : base(message, inner) { }
  }
}
