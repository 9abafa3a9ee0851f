/*
 * LanguageException subtype for unsupported features, so handlers for LanguageException also catch
 * it; constructors only forward to the base.
 */
using System;

namespace Rhino.Runtime.Code.Languages;

public class LanguageFeatureNotSupportedException : LanguageException
{
  public LanguageFeatureNotSupportedException() { }

  public LanguageFeatureNotSupportedException(string message) : base(message) { }

  public LanguageFeatureNotSupportedException(string message, Exception inner) : base(message, inner)
  { }
}
