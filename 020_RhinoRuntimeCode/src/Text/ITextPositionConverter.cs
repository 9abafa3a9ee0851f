using System.Collections.Generic;
using Rhino.Runtime.Code.Diagnostics;

namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// Maps positions in transformed text back to the text it came from.
  /// </summary>
  public interface ITextPositionConverter
  {
    IDictionary<TextPosition, TextPosition> Convert(IEnumerable<TextPosition> positions);
    TextPosition Convert(TextPosition position);
    IEnumerable<Diagnostic> Convert(IEnumerable<Diagnostic> diagnostics);
    Diagnostic Convert(Diagnostic diagnostic);
  }
}
