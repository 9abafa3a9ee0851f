using System.Collections.Generic;

namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// What to look for in a text: a term or a regular expression, with or without case.
  /// </summary>
  public interface ITextSearchCriteria
  {
    string SearchTerm { get; }
    bool IsRegex { get; }
    bool IsCaseSensitive { get; }
    bool Matches(string text);
    IEnumerable<TextSearchMatch> GetMatches(string text);
  }
}
