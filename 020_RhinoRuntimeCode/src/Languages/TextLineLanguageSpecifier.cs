using System;
using System.Text.RegularExpressions;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Represents a single-line regular-expression based language specifier that is determined
  /// by the text within the first lines (32 by default).
  /// </summary>
  /// <seealso cref="Rhino.Runtime.Code.Storage.StorageDataFilter" />
  /// <seealso cref="Rhino.Runtime.Code.Languages.ILanguageSpecifier" />
  public class TextLineLanguageSpecifier : StorageDataFilter, ILanguageSpecifier
  {
    /// <summary>
    /// The regular expression used to find the language specification line match.
    /// </summary>
    protected readonly Regex m_finder;

    /// <summary>
    /// The maximum number of lines to search for the match.
    /// </summary>
    protected readonly int m_maxLines;

    /// <summary>
    /// Gets the language specification that will be returned if the line match is found.
    /// </summary>
    public LanguageSpec LanguageSpec { get; }

    /// <summary>
    /// Initializes a new instance of the <see cref="TextLineLanguageSpecifier" /> class.
    /// </summary>
    /// <param name="finder">The regular expression.</param>
    /// <param name="spec">The language specification.</param>
    /// <exception cref="ArgumentNullException">finder or spec</exception>
    public TextLineLanguageSpecifier(Regex finder, LanguageSpec spec) : this (finder, spec, MAX_LINES)
    { }

    /// <summary>
    /// Initializes a new instance of the <see cref="TextLineLanguageSpecifier" /> class.
    /// </summary>
    /// <param name="finder">The text expression.</param>
    /// <param name="spec">The language specification.</param>
    /// <param name="maxLines">The maximum search lines.</param>
    /// <exception cref="ArgumentNullException">
    /// finder
    /// or
    /// spec
    /// </exception>
    public TextLineLanguageSpecifier(Regex finder, LanguageSpec spec, int maxLines)
    {
      if (finder is null)
        throw new ArgumentNullException(nameof(finder));
      // A null spec is refused, so a true result from Specify never hands back null.
      if (spec is null)
        throw new ArgumentNullException(nameof(spec));

      m_finder = finder;
      // A maxLines at or below the starting line number makes Specify read no lines and always
      // return false.
      m_maxLines = maxLines;
      LanguageSpec = spec;
    }

    /// <summary>
    /// Interface >> Determines whether the storage data object matches the filter.
    /// </summary>
    /// <param name="data">The storage data object.</param>
    /// <returns><c>True</c> if the given storage data is determined to be capable of specifying
    /// a match based on the filter; <c>False</c> if the storage data could not be determined to
    /// be capable of specifying a match.</returns>
    public override bool Matches(StorageData data)
    {
      // Only whether some line matches matters here; the spec is discarded.
      return Specify(StorageCharData.GetCharacters(data), out _);
    }

    /// <summary>
    /// Determines whether the source code can be specified by this instance, and returns the corresponding
    /// language specification if this instance does match the given source code.
    /// </summary>
    /// <param name="code">The object from which to determine the source code and language specification.</param>
    /// <param name="spec">When this function returns, if a match is found, contains the language specification
    /// corresponding to the source code in terms of its language identity, target architecture, and target framework.
    /// The return value is either a non-empty specification or <see cref="LanguageSpec.None"/>. This parameter is passed uninitialized.</param>
    /// <returns><c>True</c> if the language specifier becomes capable of specifying a match
    /// based on the given data; <c>False</c> if the language specifier is unable to specify
    /// a match based on the given data.</returns>
    /// <seealso cref="LanguageSpec.None" />
    /// <seealso cref="LanguageSpec.IsEmpty" />
    /// <seealso cref="ICode" />
    public virtual bool Specify(ICode code, out LanguageSpec spec) => Specify(code.Text, out spec);

    /// <summary>
    /// Determines whether the source code can be specified by this instance, and returns the corresponding
    /// language specification if this instance does match the given source code.
    /// </summary>
    /// <param name="text">The source text for which to determine the language specification.</param>
    /// <param name="spec">When this function returns, if a match is found, contains the language specification
    /// corresponding to the source code in terms of its language identity, target architecture, and target framework.
    /// The return value is either a non-empty specification or <see cref="LanguageSpec.None"/>. This parameter is passed uninitialized.</param>
    /// <returns><c>True</c> if the language specifier becomes capable of specifying a match
    /// based on the given data; <c>False</c> if the language specifier is unable to specify
    /// a match based on the given data.</returns>
    /// <seealso cref="LanguageSpec.None" />
    /// <seealso cref="LanguageSpec.IsEmpty" />
    public virtual bool Specify(string text, out LanguageSpec spec)
    {
      if (!string.IsNullOrWhiteSpace(text))
      {
        var ln = TextPosition.Start.LineNumber;
        foreach (var line in text.ToLinesLazy())
        {
          if (ln >= m_maxLines) // exit after max lines
            break;

          // Trailing whitespace is trimmed before matching, so end anchors in the pattern land on
          // the line's last visible character.
          var match = m_finder.Match(line.TrimEnd());
          if (match is object && match.Success)
          {
            // The match carries no data. The configured spec is returned as is for the first line
            // that matches.
            spec = LanguageSpec;
            return true;
          }

          ln++;
        }
      }

      spec = default;
      return false;
    }

    #region Interface >> IStorageFilter

    /// <summary>
    /// Interface >> Determines whether the currently active instance of the object matches the specified (input) object.
    /// </summary>
    /// <param name="other">The other instance that is being compared. This parameter can be null.</param>
    /// <returns><c>True</c> if the object matches the other; <c>false</c> otherwise.</returns>
    public override bool Equals(IStorageFilter other)
    {
      // Equality rests on the Regex instance alone, and LanguageSpec and maxLines are ignored. Two
      // specifiers sharing one Regex but returning different specs are therefore equal.
      return (other is TextLineLanguageSpecifier tf) && m_finder == tf.m_finder;
    }

    /// <summary>
    /// This hashes the same Regex reference that Equals compares.
    /// </summary>
    public override int GetHashCode() => m_finder.GetHashCode();

    #endregion
  }
}
