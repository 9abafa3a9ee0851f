using System;
using System.Text.RegularExpressions;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// This represents a search criteria. To be passed to each editor context to perform the search.
  /// </summary>
  public struct CodeSearchCriteria : IEquatable<CodeSearchCriteria>
  {
    #region Properties
    /// <summary>
    /// True if the search term is a regex.
    /// </summary>
    public bool IsRegex { get; }
    /// <summary>
    /// True if the search is case sensitive.
    /// </summary>
    public bool MatchCase { get; }
    /// <summary>
    /// The actual search term.
    /// </summary>
    public string SearchTerm { get; }
    #endregion

    /// <summary>
    /// Creates a new instance of <see cref="CodeSearchCriteria"/>
    /// </summary>
    /// <param name="searchTerm">The text to search. Cannot be null.</param>
    /// <param name="regex">True, if the string is regex. Otherwise plain text.</param>
    /// <param name="matchCase">True, if search is case sensitive.</param>
    public CodeSearchCriteria(string searchTerm, bool regex = false, bool matchCase = false)
    {
      // Null becomes empty so Matches and GetHashCode never see null.
      SearchTerm = searchTerm ?? string.Empty;
      // An invalid or blank pattern silently falls back to plain text search instead of throwing
      // later.
      IsRegex = regex && IsValidRegex(SearchTerm);
      MatchCase = matchCase;
    }

    /// <summary>
    /// Checks if a line matches the current search criteria.
    /// </summary>
    /// <param name="line"></param>
    /// <returns></returns>
    public bool Matches(string line)
    {
      if (IsRegex)
      {
        // The regex is rebuilt on every call, so matching many lines repeats the parse each time.
        var regex = MatchCase ? new Regex(SearchTerm) : new Regex(SearchTerm, RegexOptions.IgnoreCase);
        return regex.IsMatch(line);
      }

      // An empty term matches every line in both branches.
      return MatchCase ? line.Contains(SearchTerm) : line.IndexOf(SearchTerm, StringComparison.OrdinalIgnoreCase) >= 0;
    }

    #region Equality Members
    public static bool operator !=(CodeSearchCriteria left, CodeSearchCriteria right) => !(left == right);
    public static bool operator ==(CodeSearchCriteria left, CodeSearchCriteria right) => left.Equals(right);
    public bool Equals(CodeSearchCriteria other) => IsRegex == other.IsRegex && SearchTerm == other.SearchTerm && MatchCase == other.MatchCase;
    public override bool Equals(object obj) => obj is CodeSearchCriteria c && Equals(c);
    /// <summary>
    /// Mixes the three fields with primes 17 and 23 inside unchecked, so overflow wraps instead of
    /// throwing.
    /// </summary>
    public override int GetHashCode() => ((unchecked((17 * 23) + SearchTerm.GetHashCode()) * 23) + IsRegex.GetHashCode()) * 23 + MatchCase.GetHashCode();
    public override string ToString() => $@"""{SearchTerm}"" regex:{IsRegex} matchCase:{MatchCase}";
    #endregion

    #region Statics

    /// <summary>
    /// Checks whether a string is a valid regex expression.
    /// </summary>
    /// <param name="pattern"></param>
    /// <returns></returns>
    static bool IsValidRegex(string pattern)
    {
      // Blank patterns are rejected so a whitespace term never runs as a regex.
      if (string.IsNullOrWhiteSpace(pattern))
        return false;

      try
      {
        // Matching against an empty input only forces the pattern to compile; an ArgumentException
        // means invalid syntax.
        _ = Regex.Match("", pattern);
      }
      catch (ArgumentException)
      {
        return false;
      }

      return true;
    }
    #endregion
  }
}
