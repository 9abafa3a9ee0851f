using System;
using System.Text;

namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// Manages a range of text between two specific positions in a text buffer, where 
  /// the first position indicates the starting point and the second point indicates
  /// the ending point.
  /// </summary>
  public class TextRange
  {
    /// <summary>
    /// The separator between line numbers and column positions.
    /// </summary>
    public const char SEPARATOR = ':';

    /// <summary>
    /// Gets an empty text range.
    /// </summary>
    public static TextRange Empty { get; } = new TextRange(TextPosition.None, TextPosition.None);

    /// <summary>
    /// Gets the point in the text buffer where this text range starts.
    /// </summary>
    public TextPosition Start { get; private set; } = TextPosition.Start;
    /// <summary>
    /// Gets the point in the text buffer where this text range ends.
    /// </summary>
    public TextPosition End { get; private set; } = TextPosition.None;

    /// <summary>
    /// Empty constructor to leave the text range as empty.
    /// </summary>
    protected TextRange() { }

    /// <summary>
    /// Initialization constructor.
    /// </summary>
    /// <param name="startLine"></param>
    /// <param name="startColumn"></param>
    /// <param name="endLine"></param>
    /// <param name="endColumn"></param>
    public TextRange(int startLine, int startColumn, int endLine, int endColumn)
    {
      Start = new TextPosition(startLine, startColumn);
      End = new TextPosition(endLine, endColumn);
    }
    /// <summary>
    /// Initialization constructor.
    /// </summary>
    /// <param name="start"></param>
    /// <param name="end"></param>
    public TextRange(TextPosition start, TextPosition end)
    {
      Start = start;
      End = end;
    }

    /// <summary>
    /// Indicates whether this text range contains the specified position.
    /// </summary>
    /// <param name="position">The position to situate.</param>
    /// <returns>True if the position is within the range; false, otherwise.</returns>
    public bool Contains(TextPosition position)
    {
      // Both ends are inclusive, so a position equal to End still counts as inside the range.
      return (position >= Start) && (position <= End);
    }

    /// <summary>
    /// Range operators order by containment, not by position: l &gt; r means l strictly encloses r
    /// at both ends. A null operand makes every one of these false, so two ranges can be neither
    /// greater nor less than each other.
    /// </summary>
    public static bool operator >(TextRange l, TextRange r)
    {
      return (((object)l) != null) && (((object)r) != null) && (l.Start < r.Start && l.End > r.End);
    }
    /// <summary>
    /// Non-strict containment, so two equal ranges satisfy both &gt;= and &lt;=.
    /// </summary>
    public static bool operator >=(TextRange l, TextRange r)
    {
      return (((object)l) != null) && (((object)r) != null) && (l.Start <= r.Start && l.End >= r.End);
    }
    /// <summary>
    /// l &lt; r means l lies strictly inside r at both ends.
    /// </summary>
    public static bool operator <(TextRange l, TextRange r)
    {
      return (((object)l) != null) && (((object)r) != null) && (l.Start > r.Start && l.End < r.End);
    }
    public static bool operator <=(TextRange l, TextRange r)
    {
      return (((object)l) != null) && (((object)r) != null) && (l.Start >= r.Start && l.End <= r.End);
    }

    /// <summary>
    /// Compares two text range instances for value-based equality.
    /// </summary>
    /// <param name="l">The left instance.</param>
    /// <param name="r">The right instance.</param>
    /// <returns></returns>
    public static bool operator ==(TextRange l, TextRange r)
    {
      // The casts to object keep the null checks from calling this operator again. Two nulls
      // compare equal, and null against an instance compares unequal.
      return ((((object)l) != null) ? l.Equals(r) : (((object)r) == null));
    }
    /// <summary>
    /// Compares two text range instances for value-based inequality.
    /// </summary>
    /// <param name="l">The left instance.</param>
    /// <param name="r">The right instance.</param>
    /// <returns></returns>
    public static bool operator !=(TextRange l, TextRange r)
    {
      return !(l == r);
    }

    public virtual bool Equals(TextRange other)
    {
      // Value equality needs both endpoints to match; the cast avoids the overloaded operator here
      // too.
      return ((object)other != null) && (Start.Equals(other.Start) && End.Equals(other.End));
    }

    public override bool Equals(object obj)
    {
      // Anything that is not a TextRange becomes null through "as" and therefore compares unequal.
      return (obj != null) && (((object)this == obj) || Equals(obj as TextRange));
    }
    public override int GetHashCode()
    {
      // Only Start is hashed. Equal ranges always share a Start, so this agrees with Equals, but
      // every range starting at the same point lands in the same bucket.
      return Start.GetHashCode();
    }

    public override string ToString()
    {
      // Start 3:5 and end 4:0 format as "[3:5, 4:0]".
      var retVal = new StringBuilder();
      retVal.Append('[');
      retVal.Append(Start.LineNumber);
      retVal.Append(SEPARATOR);
      retVal.Append(Start.ColumnNumber);
      retVal.Append(", ");
      retVal.Append(End.LineNumber);
      retVal.Append(SEPARATOR);
      retVal.Append(End.ColumnNumber);
      retVal.Append(']');

      return retVal.ToString();
    }
  }

  /// <summary>
  /// Manages search parameters within a specified set of text and the ability to match 
  /// whether patterns are contained within the text buffer.
  /// </summary>
  public class TextSearchCriteria : ITextSearchCriteria, IEquatable<ITextSearchCriteria>, Rhino.Runtime.Code.Serialization.ISerializable
  {
    /// <summary>
    /// Gets the default criteria; which matches all instances.
    /// </summary>
    public static TextSearchCriteria Any { get; } = new TextSearchCriteria(new System.Text.RegularExpressions.Regex(".*"), false);
    /// <summary>
    /// Gets the empty criteria; which matches no instances.
    /// </summary>
    public static TextSearchCriteria None { get; } = new TextSearchCriteria();

    /// <summary>
    /// Gets the search text.
    /// </summary>
    public string SearchTerm { get; protected set; } = string.Empty;
    /// <summary>
    /// Indicates whether the <see cref="TextSearchCriteria.SearchTerm"/> is a regular expression pattern.
    /// </summary>
    public bool IsRegex { get; protected set; } = false;
    /// <summary>
    /// Gets whether the search is in a case-sensitive manner.
    /// </summary>
    public bool IsCaseSensitive { get; protected set; } = false;

    /// <summary>
    /// Indicates whether, after reduction, there is a search term to match against.
    /// </summary>
    public bool HasSearchTerm => !string.IsNullOrEmpty(SearchTerm);


    /// <summary>
    /// Empty constructor for default initialization with deserialization.
    /// </summary>
    [Rhino.Runtime.Code.Serialization.DataConstructor]
    protected TextSearchCriteria() { }

    /// <summary>
    /// Initialization constructor.
    /// </summary>
    /// <param name="searchTerm">The text to find within a span of text.</param>
    /// <param name="isCaseSensitive">Indicates whether case sensitive.</param>
    public TextSearchCriteria(string searchTerm, bool isCaseSensitive = false)
    {
      // A null term is stored as empty, so HasSearchTerm and Write never see null.
      SearchTerm = searchTerm ?? string.Empty;
      IsRegex = false;
      IsCaseSensitive = isCaseSensitive;
    }
    /// <summary>
    /// Initialization constructor.
    /// </summary>
    /// <param name="regex">The regular expression pattern to use as <see cref="TextSearchCriteria.SearchTerm"/>.</param>
    /// <param name="isCaseSensitive">Indicates whether case sensitive.</param>
    public TextSearchCriteria(System.Text.RegularExpressions.Regex regex, bool isCaseSensitive = false)
    {
      // Only the pattern text is kept. The options of the passed Regex are dropped, case
      // sensitivity comes only from isCaseSensitive, and the pattern is compiled again on every
      // search.
      SearchTerm = regex.ToString();
      IsRegex = true;
      IsCaseSensitive = isCaseSensitive;
    }
    /// <summary>
    /// Copy constructor.
    /// </summary>
    /// <param name="criteria">The criteria to copy.</param>
    public TextSearchCriteria(ITextSearchCriteria criteria)
    {
      SearchTerm = criteria.SearchTerm;
      IsRegex = criteria.IsRegex;
      IsCaseSensitive = criteria.IsCaseSensitive;
    }

    /// <summary>
    /// Determines whether the data in the instance matches the text.
    /// </summary>
    /// <param name="text">The text buffer to look for the search criteria.</param>
    /// <returns>True if the text contains this criteria; false, otherwise.</returns>
    public virtual bool Matches(string text)
    {
      // The instance methods forward to the static helpers, so overrides can still reach the
      // shared logic.
      return Matches(this, text);
    }
    /// <summary>
    /// Gets all matches for the data in the instance matches in the text.
    /// </summary>
    /// <param name="text">The text buffer to look for the search criteria.</param>
    /// <returns>The matches of this criteria within the text.</returns>
    public virtual System.Collections.Generic.IEnumerable<TextSearchMatch> GetMatches(string text)
    {
      return GetMatches(this, text);
    }

    /// <summary>
    /// Determines whether the data in the instance matches the text.
    /// </summary>
    /// <param name="criteria">The criteria to search for.</param>
    /// <param name="text">The text buffer to look for the search criteria.</param>
    /// <returns>True if the text contains this criteria; false, otherwise.</returns>
    protected static bool Matches(TextSearchCriteria criteria, string text)
    {
      if (criteria.IsRegex)
      {
        // An invalid pattern throws from the Regex constructor here, on every call.
        var pattern = criteria.IsCaseSensitive ? new System.Text.RegularExpressions.Regex(criteria.SearchTerm)
                                               : new System.Text.RegularExpressions.Regex(criteria.SearchTerm, System.Text.RegularExpressions.RegexOptions.IgnoreCase);

        var matches = pattern.Matches(text);
        // A MatchCollection only holds successful matches, so this returns true at the first match
        // and false when there are none.
        foreach (System.Text.RegularExpressions.Match match in matches)
        {
          if (match.Success)
          {
            return true;
          }
        }
        return false;
      }
      // Plain terms count as found at any non-negative index.
      return (text.IndexOf(criteria.SearchTerm, criteria.IsCaseSensitive) > -1);
    }
    /// <summary>
    /// Gets all matches for the data in the instance matches in the text.
    /// </summary>
    /// <param name="criteria">The criteria to search for.</param>
    /// <param name="text">The text buffer to look for the search criteria.</param>
    /// <returns>The matches of the criteria within the text.</returns>
    protected static System.Collections.Generic.IEnumerable<TextSearchMatch> GetMatches(TextSearchCriteria criteria, string text)
    {
      // This is an iterator. Nothing runs, including building the Regex and any exception from a
      // bad pattern, until the result is enumerated, and each enumeration builds the pattern
      // again.
      if (criteria.IsRegex)
      {
        var pattern = criteria.IsCaseSensitive ? new System.Text.RegularExpressions.Regex(criteria.SearchTerm)
                                               : new System.Text.RegularExpressions.Regex(criteria.SearchTerm, System.Text.RegularExpressions.RegexOptions.IgnoreCase);

        var matches = pattern.Matches(text);
        foreach (System.Text.RegularExpressions.Match match in matches)
        {
          if (match.Success)
          {
            var matchText = match.Value;
            // The end position is the index one past the last matched character. A match at index
            // 4 of length 3 spans the positions for indices 4 and 7. A match whose index cannot be
            // turned into a position is skipped without error.
            if (text.TryGetPosition(match.Index, out var start) &&
                text.TryGetPosition(match.Index + matchText.Length, out var end))
            {
              var range = new TextRange(start, end);
              yield return new TextSearchMatch(range, criteria, match);
            }
          }
        }
      }
      else
      {
        var indices = text.IndicesOf(criteria.SearchTerm, criteria.IsCaseSensitive);
        foreach (int index in indices)
        {
          // The text is cut from the buffer, so a case-insensitive match carries the buffer's
          // casing rather than the search term's. TryReplace later removes exactly this many
          // characters.
          var matchText = text.Substring(index, criteria.SearchTerm.Length);
          if (text.TryGetPosition(index, out var start) &&
              text.TryGetPosition(index + matchText.Length, out var end))
          {
            var range = new TextRange(start, end);
            yield return new TextSearchMatch(range, criteria, matchText);
          }
        }
      }
    }

    /// <summary>
    /// Compares two criteria instances for value-based inequality.
    /// </summary>
    /// <param name="left">The left instance to compare.</param>
    /// <param name="right">The right instance to compare.</param>
    /// <returns>True if the two are not equivalent; false, otherwise.</returns>
    public static bool operator !=(TextSearchCriteria left, TextSearchCriteria right)
    {
      return !(left == right);
    }
    /// <summary>
    /// Compares two criteria instances for value-based equality.
    /// </summary>
    /// <param name="left">The left instance to compare.</param>
    /// <param name="right">The right instance to compare.</param>
    /// <returns>True if the two are equal; false, otherwise.</returns>
    public static bool operator ==(TextSearchCriteria left, TextSearchCriteria right)
    {
      // The cast selects the virtual interface overload, so a replace criteria on the left also
      // compares ReplaceTerm.
      return ((((object)left) != null) ? left.Equals((ITextSearchCriteria)right) : (((object)right) == null));
    }


    public virtual bool Equals(ITextSearchCriteria other)
    {
      if (other is null) { return false; }

      // All three fields must agree, and terms compare ordinally.
      return IsRegex == other.IsRegex &&
             IsCaseSensitive == other.IsCaseSensitive &&
             SearchTerm == other.SearchTerm;
    }

    public override bool Equals(object obj)
    {
      // Any ITextSearchCriteria implementation can compare equal, not only this class.
      return (obj != null) && (((object)this == obj) || Equals(obj as ITextSearchCriteria));
    }

    public override string ToString()
    {
      // Plain case-insensitive "foo" gives "s/foo/I". Case-sensitive regex "a+" gives "s/a+/g".
      var retVal = new StringBuilder("s/");
      retVal.Append(SearchTerm);
      retVal.Append('/');
      if (IsRegex) { retVal.Append('g'); }
      if (!IsCaseSensitive) { retVal.Append("I"); }

      return retVal.ToString();
    }

    public override int GetHashCode()
    {
      // Only IsRegex is hashed. Equal instances always hash alike, but all criteria fall into at
      // most two buckets.
      return IsRegex.GetHashCode();
    }


    #region ISerializable
    public virtual void Read(Rhino.Runtime.Code.Serialization.IReader reader)
    {
      // An absent key leaves the current value. Read into a freshly constructed instance, the
      // defaults stay false and empty.
      if (reader.TryReadBoolean("isRegex", out var isRegex)) { IsRegex = isRegex; }
      if (reader.TryReadBoolean("isCaseSensitive", out var caseSensitive)) { IsCaseSensitive = caseSensitive; }

      if (reader.TryReadString("searchTerm", out var searchTerm)) { SearchTerm = searchTerm; }
    }

    public virtual void Write(Rhino.Runtime.Code.Serialization.IWriter writer)
    {
      // Only non-default values are written. Read leaves defaults in place for absent keys, so the
      // round trip into a new instance restores false flags and an empty term.
      if (IsRegex) { writer.WriteBoolean("isRegex", IsRegex); }
      if (IsCaseSensitive) { writer.WriteBoolean("isCaseSensitive", IsCaseSensitive); }

      if (!string.IsNullOrEmpty(SearchTerm)) { writer.WriteString("searchTerm", SearchTerm); }
    }
    #endregion
  }

  /// <summary>
  /// Manages search and replace parameters within a specified set of text 
  /// and the ability to match for and replace patterns within the text buffer.
  /// </summary>
  public class TextSearchReplaceCriteria : TextSearchCriteria, ITextSearchReplaceCriteria
  {
    /// <summary>
    /// Gets the default criteria; which matches all instances.
    /// </summary>
    public static new TextSearchReplaceCriteria Any { get; } = new TextSearchReplaceCriteria(new System.Text.RegularExpressions.Regex(".*"), string.Empty, false);
    /// <summary>
    /// Gets the empty criteria; which matches no instances.
    /// </summary>
    public static new TextSearchReplaceCriteria None { get; } = new TextSearchReplaceCriteria();

    /// <summary>
    /// Indicates whether this instance can replace the search term.
    /// </summary>
    public bool CanReplace => SearchTerm != ReplaceTerm;

    /// <summary>
    /// Gets the replace text.
    /// </summary>
    public string ReplaceTerm { get; protected set; } = string.Empty;

    /// <summary>
    /// Indicates whether, after reduction, there is a replacement term.
    /// </summary>
    public bool HasReplaceTerm => !string.IsNullOrEmpty(ReplaceTerm);


    /// <summary>
    /// Empty constructor for default initialization with deserialization.
    /// </summary>
    [Rhino.Runtime.Code.Serialization.DataConstructor]
    protected TextSearchReplaceCriteria() { }

    /// <summary>
    /// Initialization constructor.
    /// </summary>
    /// <param name="searchTerm">The text to find within a span of text.</param>
    /// <param name="replaceTerm">The text to replace the search term with.</param>
    /// <param name="isCaseSensitive">Indicates whether case sensitive.</param>
    public TextSearchReplaceCriteria(string searchTerm, string replaceTerm, bool isCaseSensitive = false)
      : base(searchTerm, isCaseSensitive)
    {
      // A null replacement becomes empty, which makes a replace delete the match.
      ReplaceTerm = replaceTerm ?? string.Empty;
    }
    /// <summary>
    /// Initialization constructor.
    /// </summary>
    /// <param name="regex">The regular expression pattern to use as <see cref="TextSearchCriteria.SearchTerm"/>.</param>
    /// <param name="replaceTerm">The text to replace the search term with.</param>
    /// <param name="isCaseSensitive">Indicates whether case sensitive.</param>
    public TextSearchReplaceCriteria(System.Text.RegularExpressions.Regex regex, string replaceTerm, bool isCaseSensitive = false)
      : base(regex, isCaseSensitive)
    {
      ReplaceTerm = replaceTerm ?? string.Empty;
    }
    /// <summary>
    /// Copy constructor.
    /// </summary>
    /// <param name="criteria">The criteria to copy.</param>
    public TextSearchReplaceCriteria(ITextSearchReplaceCriteria criteria)
      : base(criteria)
    {
      ReplaceTerm = criteria.ReplaceTerm;
    }

    /// <summary>
    /// Replaces the <see cref="TextSearchCriteria.SearchTerm"/> at the matching <see cref="TextRange"/> in the <paramref name="text"/> buffer with the 
    /// <see cref="ReplaceTerm"/>.
    /// </summary>
    /// <param name="text">The text buffer to update.</param>
    /// <param name="match">The <see cref="TextSearchMatch"/> instance to replace.</param>
    /// <param name="xformed">The result after replacement of the specified matched range within <paramref name="text"/>.</param>
    /// <param name="xrange">The resulting range information after replacing <see cref="TextSearchCriteria.SearchTerm"/> with <see cref="ReplaceTerm"/>.</param>
    /// <returns>True if the replace succeeded; false, otherwise.</returns>
    public virtual bool TryReplace(string text, TextSearchMatch match, out string xformed, out TextRange xrange)
    {
      xformed = null;
      xrange = null;
      // The replacement comes from the match's own criteria, not from this instance. If the match
      // came from a search-only criteria, the result is false and both outputs stay null.
      if (!(match.Criteria is ITextSearchReplaceCriteria target))
        return false;

      var start = match.Range.Start;

      // If the start cannot be mapped to an index, the result is false and the outputs stay null.
      if (text.TryGetIndex(start, out var index))
      {
        var txtMatch = match.Text;
        var txtReplace = GetReplacement(match, target);

        // The length removed is that of the matched text, not of the search term, which matters
        // for regex matches. For "abc foo" with "foo" at index 4 and replacement "barbaz", the
        // result is "abc barbaz" and the new range ends at the position for index 10.
        xformed = text.Remove(index, txtMatch.Length).Insert(index, txtReplace);

        // If no end position can be derived, a zero-width range at the start is returned and the
        // call still reports success.
        if (xformed.TryGetPosition(index + txtReplace.Length, out var finish))
        {
          xrange = new TextRange(start, finish);
        }
        else { xrange = new TextRange(start, start); }

        return true;
      }
      return false;
    }

    /// <summary>
    /// Calculates the replacement text for a given <see cref="TextSearchMatch"/> instance and the specified search and replace criteria.
    /// </summary>
    /// <param name="match">The <see cref="TextSearchMatch"/> instance to use.</param>
    /// <param name="criteria">The <see cref="ITextSearchReplaceCriteria"/> instance with the search and replace criteria.</param>
    /// <returns>The text to replace with; empty string if none.</returns>
    protected static string GetReplacement(TextSearchMatch match, ITextSearchReplaceCriteria criteria)
    {
      if (criteria.IsRegex)
      {
        var retVal = criteria.ReplaceTerm; // at a minimum, the text replacement is for all matches.

        // We're now looking to see whether groups are specified in capture group format ($1)
        var gmatcher = new System.Text.RegularExpressions.Regex(@"\$(?<index>\d+)?", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        // This finds "$" optionally followed by digits. A bare "$" yields an empty index that
        // fails to parse, and an index with no such group is left verbatim. Group 0 is the whole
        // match. Search "(\w+)@(\w+)" with replacement "$2 at $1" on "me@host" gives "host at me".
        var gmatches = gmatcher.Matches(criteria.ReplaceTerm);
        foreach (System.Text.RegularExpressions.Match m in gmatches)
        {
          var field = m.Groups["index"].Value; // this has to be the digit (corresponding to the group index)
          if ((field != null) && (int.TryParse(field, out int index)))
          {
            if(match.TryGetMatchGroup(index, out var group))
            {
              retVal = retVal.Replace(m.Value, group.Value);
            }
          }
        }
        return retVal;
      }
      return criteria.ReplaceTerm;
    }


    public override bool Equals(ITextSearchCriteria other)
    {
      if (base.Equals(other))
      {
        // Against a criteria without a replace term, only the base fields decide. Since the base
        // never looks at ReplaceTerm, this holds in both directions.
        return other is ITextSearchReplaceCriteria replace ? ReplaceTerm == replace.ReplaceTerm : true;
      }
      return false;
    }

    public override string ToString()
    {
      // Plain case-insensitive "foo" to "bar" gives "s/foo/bar/I".
      var retVal = new StringBuilder("s/");
      retVal.Append(SearchTerm);
      retVal.Append('/');
      retVal.Append(ReplaceTerm);
      retVal.Append('/');
      if (IsRegex) { retVal.Append('g'); }
      if (!IsCaseSensitive) { retVal.Append("I"); }

      return retVal.ToString();
    }


    #region ISerializable
    public override void Read(Rhino.Runtime.Code.Serialization.IReader reader)
    {
      base.Read(reader);

      // An absent key keeps the current ReplaceTerm, matching Write, which skips empty terms.
      if (reader.TryReadString("replaceTerm", out var replaceTerm)) { ReplaceTerm = replaceTerm; }
    }

    public override void Write(Rhino.Runtime.Code.Serialization.IWriter writer)
    {
      base.Write(writer);

      if (!string.IsNullOrEmpty(ReplaceTerm)) { writer.WriteString("replaceTerm", ReplaceTerm); }
    }
    #endregion
  }


  /// <summary>
  /// Manages a match for search parameters in a specific set of text.
  /// </summary>
  public class TextSearchMatch : TextSpan
  {
    /// <summary>
    /// Match.Empty marks a plain-text match. Match has no == overload, so the comparison in
    /// TryGetMatch is by reference.
    /// </summary>
    protected System.Text.RegularExpressions.Match m_match = System.Text.RegularExpressions.Match.Empty;

    /// <summary>
    /// Gets the <see cref="TextSearchCriteria"/>.
    /// </summary>
    public TextSearchCriteria Criteria { get; } = TextSearchCriteria.None;


    /// <summary>
    /// Initialization constructor.
    /// </summary>
    /// <param name="range">The range to where the <paramref name="match"/> was located.</param>
    /// <param name="criteria">The criteria to search for.</param>
    /// <param name="match">The matching text within the <paramref name="range"/>.</param>
    public TextSearchMatch(TextRange range, TextSearchCriteria criteria, string match)
      : base(range, match)
    {
      // Plain-text matches keep m_match at Match.Empty, so TryGetMatch returns false for them.
      Criteria = criteria;
    }
    /// <summary>
    /// Initialization constructor.
    /// </summary>
    /// <param name="range">The range to where the <paramref name="match"/> was located.</param>
    /// <param name="criteria">The criteria to search for.</param>
    /// <param name="match">The match that represents the text within the <paramref name="range"/>.</param>
    public TextSearchMatch(TextRange range, TextSearchCriteria criteria, System.Text.RegularExpressions.Match match)
      : base(range, match.Value)
    {
      // Text is taken from match.Value in the base call, so a null match throws before this body
      // runs.
      m_match = match;
      Criteria = criteria;
    }
    /// <summary>
    /// Copy constructor.
    /// </summary>
    /// <param name="match">The instance to copy.</param>
    public TextSearchMatch(TextSearchMatch match)
      : base(match)
    {
      m_match = match.m_match;
      Criteria = match.Criteria;
    }


    /// <summary>
    /// Attempts to retrieve the regular expression <see cref="TextSearchCriteria.SearchTerm"/> match.
    /// </summary>
    /// <param name="match">The associated <see cref="System.Text.RegularExpressions.Match"/> instance to retrieve.</param>
    /// <returns>True if the match is available; false, otherwise.</returns>
    public bool TryGetMatch(out System.Text.RegularExpressions.Match match)
    {
      match = null;
      if (m_match != System.Text.RegularExpressions.Match.Empty)
      {
        match = m_match;
        return true;
      }
      return false;
    }
    /// <summary>
    /// Attempts to retrieve a group instance by its index of the regular expression <see cref="TextSearchCriteria.SearchTerm"/> match.
    /// </summary>
    /// <param name="index">The index of the group to retrieve.</param>
    /// <param name="group">The matching <see cref="System.Text.RegularExpressions.Group"/> instance to retrieve.</param>
    /// <returns>True if the match is available; false, otherwise.</returns>
    public bool TryGetMatchGroup(int index, out System.Text.RegularExpressions.Group group)
    {
      group = null;
      // Negative and out-of-range indices fail instead of throwing. Index 0 is the whole match.
      if (index >= 0 && m_match.Groups.Count > index)
      {
        group = m_match.Groups[index];
        return true;
      }
      return false;
    }


    /// <summary>
    /// Replaces the <paramref name="text"/> at the matching <see cref="TextRange"/> with the 
    /// <see cref="TextSearchReplaceCriteria.ReplaceTerm"/>, if available.
    /// </summary>
    /// <param name="text">The text buffer to update.</param>
    /// <param name="xformed">The result after replacement of the specified matched range within <paramref name="text"/>.</param>
    /// <param name="xrange">The resulting range information after replacing <see cref="TextSearchCriteria.SearchTerm"/> with <see cref="TextSearchReplaceCriteria.ReplaceTerm"/>.</param>
    /// <returns>True if the replace succeeded; false, otherwise.</returns>
    public bool TryReplace(string text, out string xformed, out TextRange xrange)
    {
      xformed = null;
      xrange = null;
      // Only the TextSearchReplaceCriteria class can replace here; an ITextSearchReplaceCriteria
      // implemented elsewhere makes this return false with null outputs.
      return (Criteria is TextSearchReplaceCriteria rcriteria) && rcriteria.TryReplace(text, this, out xformed, out xrange);
    }

    public override bool Equals(TextSpan other)
    {
      if (base.Equals(other))
      {
        // Criteria are compared only when the other span is also a match. A plain TextSpan equal
        // under the base comparison counts as equal.
        return other is TextSearchMatch target ? Criteria.Equals(target.Criteria) : true;
      }
      return false;
    }

    public override int GetHashCode()
    {
      // Equal matches have equal criteria, so hashing only the criteria agrees with Equals.
      return Criteria.GetHashCode();
    }

    public override string ToString()
    {
      var retVal = new StringBuilder();
      var stxt = Range.ToString();
      // The closing bracket of the range text is dropped before the criteria are appended. Range
      // [1:4, 1:7] with term "foo" found as "Foo", case-insensitive, gives "[1:4, 1:7
      // s/foo/Foo/I".
      retVal.Append(stxt.Substring(0, stxt.Length - 1));
      retVal.Append(" s/");
      retVal.Append(Criteria.SearchTerm);
      retVal.Append('/');
      retVal.Append(Text);
      retVal.Append('/');
      if (Criteria.IsRegex) { retVal.Append('g'); }
      if (!Criteria.IsCaseSensitive) { retVal.Append("I"); }

      return retVal.ToString();
    }
  }
}
