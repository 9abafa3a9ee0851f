using System;
using System.Text.RegularExpressions;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Independently represents a regular-expression based language specification that is determined by the text
  /// provided from <see cref="TextPosition.Start"/>.
  /// </summary>
  /// <seealso cref="Rhino.Runtime.Code.Storage.StorageDataFilter" />
  /// <seealso cref="Rhino.Runtime.Code.Languages.ILanguageSpecifier" />
  public class TextLanguageSpecifier : StorageDataFilter, ILanguageSpecifier
  {
    /// <summary>
    /// The regular expression used to find the language specification text query.
    /// </summary>
    protected readonly Regex m_finder;

    /// <summary>
    /// The name of the regular expression group that will capture the language specification text query.
    /// </summary>
    protected readonly string m_specGroup;

    /// <summary>
    /// Initializes a new instance of the <see cref="TextLanguageSpecifier" /> class.
    /// </summary>
    /// <param name="finder">The text expression.</param>
    /// <param name="specGroupName">Name of the specification group.</param>
    /// <exception cref="ArgumentNullException">
    /// finder
    /// </exception>
    public TextLanguageSpecifier(Regex finder, string specGroupName)
      : base()
    {
      if (finder is null)
        throw new ArgumentNullException(nameof(finder));

      m_finder = finder;
      m_specGroup = specGroupName;
    }

    /// <summary>
    /// This matches one trimmed line: an optional leading "//", optional whitespace, "#!", at least
    /// one whitespace, then text without a colon up to the end. "#! python 3" captures "python 3"
    /// and "// #! csharp" captures "csharp". "#!python" and "#! a:b" do not match.
    /// </summary>
    public static TextLanguageSpecifier HashBang { get; } =
      new TextLanguageSpecifier(
        new Regex(@"^(\/\/)?\s*?#!\s+(?<spec>([^:]+))?$", RegexOptions.IgnoreCase),
        "spec");


    /// <summary>
    /// Interface >> Determines whether the storage data object matches the filter.
    /// </summary>
    /// <param name="data">The storage data object.</param>
    /// <returns><c>True</c> if the given storage data is determined to be capable of specifying
    /// a match based on the filter; <c>False</c> if the storage data could not be determined to
    /// be capable of specifying a match.</returns>
    public override bool Matches(StorageData data)
    {
      // The spec is discarded. A line that matches but then fails to parse counts as no match.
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
          if (ln >= MAX_LINES) // exit after 32 lines
            break;

          // TrimEnd drops trailing whitespace, including any carriage return left on the line, so
          // the $ anchor can match.
          var match = m_finder.Match(line.TrimEnd());
          // The first matching line decides the result. If its capture does not parse, false is
          // returned without looking at later lines.
          if (match is object && match.Success)
            return LanguageSpec.TryParse(match.Groups[m_specGroup].Value ?? string.Empty, out spec);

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
      // Regex does not override equality, so this compares instances. Two specifiers built from
      // separate Regex objects with the same pattern are unequal, and the group name is not
      // compared.
      return (other is TextLanguageSpecifier tf) && m_finder == tf.m_finder;
    }

    public override int GetHashCode() => m_finder.GetHashCode();

    #endregion
  }
}
