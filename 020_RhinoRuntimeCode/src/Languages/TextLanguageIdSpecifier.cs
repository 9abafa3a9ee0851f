/*
 * Finds a language spec written in a header line of text, marked by "#!" and optionally preceded
 * by "//". Specify scans lines from the top and passes the text after the marker from the first
 * matching line to LanguageSpec.TryParse. Matches runs the same scan on the characters of stored
 * data, so the class also works as a storage filter. Two specifiers are equal when their
 * LanguageId values are equal.
 */
namespace Rhino.Runtime.Code.Languages
{
  using Rhino.Runtime.Code.Storage;
  using Rhino.Runtime.Code.Text;
  using System;
  using System.Text.RegularExpressions;

  public sealed class TextLanguageIdSpecifier : StorageDataFilter,ILanguageSpecifier, IEquatable< TextLanguageIdSpecifier>
  {
    /// <summary>
    /// A line matches when it has an optional "//", optional whitespace, "#!", at least one
    /// whitespace character, and then an optional spec capture with no colon.
    /// </summary>
    static readonly Regex s_specFinder = new Regex(@"^(\/\/)?\s*?#!\s+(?<spec>([^:]+))?$", RegexOptions.IgnoreCase);
    

    #region ILanguageSpecifier members

    #region properties

    /// <summary>
    /// Gets the associated <see cref="LanguageIdentity"/>. Must be unique.
    /// </summary>
    public LanguageIdentity LanguageId { get; }

    #endregion

    #region ctor

    public TextLanguageIdSpecifier(LanguageIdentity languageIdentity)
    {
      LanguageId = languageIdentity;
    }

    #endregion

    #region methods

    public override bool Matches(StorageData data) => Specify(StorageCharData.GetCharacters(data), out _);
    
    public bool Specify(ICode code, out LanguageSpec languageSpec) => Specify(code.Text, out languageSpec);

    /// <summary>
    /// Tries to determine a <see cref="LanguageSpec"/> from the text.
    /// </summary>
    public bool Specify(string text, out LanguageSpec languageSpec)
    {
      if (string.IsNullOrWhiteSpace(text) is false)
      {
        int lineNumber = TextPosition.Start.LineNumber;
        foreach (var line in text.ToLinesLazy())
        {
          // The scan stops once the counter reaches MAX_LINES, so a header further down the text
          // is never found.
          if (lineNumber >= MAX_LINES)
            break;

          var match = s_specFinder.Match(line.TrimEnd());
          // The first matching line decides the result: if its spec fails to parse, later lines
          // are not tried.
          if (match != null && match.Success)
            return LanguageSpec.TryParse(match.Groups["spec"].Value ?? string.Empty, out languageSpec);
          lineNumber++;
        }
      }
      
      languageSpec = null;
      return false;
    }

    #endregion

    #endregion

    #region IEquatable members

    public bool Equals(TextLanguageIdSpecifier other)
    {
      if (other is null)
        return false;
      // Equality and the hash code depend only on LanguageId.
      return LanguageId == other.LanguageId;
    }

    public override bool Equals(IStorageFilter other) => Equals(other as TextLanguageIdSpecifier);
    public override bool Equals(object obj) => Equals(obj as TextLanguageIdSpecifier);
    public override int GetHashCode() => LanguageId.GetHashCode();

    #endregion
  }
}
