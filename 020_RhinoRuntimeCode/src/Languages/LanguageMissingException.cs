/*
 * Thrown when no language matches; the three constructors build the message from a spec, a code
 * item's spec, or a library's spec.
 */
using System;

namespace Rhino.Runtime.Code.Languages;

public class LanguageMissingException : Exception {
  public LanguageMissingException(LanguageSpec spec) : base(string.Format("Can not find language {0}", spec)) { }
  public LanguageMissingException(ICode code) : base(string.Format("Can not find language {0} for {1}", code.LanguageSpec, code)) { }
  public LanguageMissingException(ILanguageLibrary library) : base(string.Format("Can not find library language {0}", library.LanguageSpec)) { }
}
