/*
 * Holds one string behind a recursive reader-writer lock and sends every public modification
 * through SetText. SetText refuses read-only containers, skips writes whose signature matches the
 * current one, and raises OnTextChanged for subclasses. The Set overloads accept a whole string,
 * one patch or a patch sequence, and may pass the result through the overridable Transform
 * depending on TransformPolicy. Insert, Remove and the search-and-replace helpers build on those
 * overloads, taking one snapshot of the text so that matching and replacing see the same content.
 * Equality and hashing use the signature.
 */
using Rhino.Runtime.Code.Storage;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Rhino.Runtime.Code.Text
{
  public abstract class TextContainer : IEquatable<TextContainer>
  {
    #region Members
    /// <summary>
    /// Toggled through IsReadOnly; while true, SetText and the patch overloads of Set throw
    /// ReadOnlyTextException.
    /// </summary>
    protected bool m_readonly = false;

    /// <summary>
    /// Recursion is allowed, so the lock can be re-entered on a thread that already holds it.
    /// GetText and SetText release it only if the current thread still holds it.
    /// </summary>
    protected readonly ReaderWriterLockSlim m_textLock = new ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion);

    protected string m_text = string.Empty;

    #endregion

    #region Properties

    /// <summary>
    /// Recomputed on each successful write; it decides change detection in SetText and equality
    /// between containers.
    /// </summary>
    public string Signature { get; private set; } = string.Empty;

    public bool IsReadOnly
    {
      get => m_readonly;
      // The hook fires only on an actual flip, so assigning the same value twice raises nothing.
      set
      {
        if (m_readonly != value)
        {
          m_readonly = value;
          OnTextReadOnlyChanged();
        }
      }
    }

    /// <summary>
    /// OnlyTransformOnSet applies Transform to whole strings, OnlyTransformOnPatch to patches, and
    /// AlwaysTransform to both; any other value stores the text as given.
    /// </summary>
    public TextTransformPolicy TransformPolicy { get; set; }

    #endregion

    #region Methods

    // Main Text Manipulation

    public TextChange Set(string text)
    {
      // There is no read-only check here, because SetText throws instead. A false return from
      // Transform stores the text untouched.
      var alwaysTransform = TextTransformPolicy.AlwaysTransform == TransformPolicy;
      if ((TextTransformPolicy.OnlyTransformOnSet == TransformPolicy || alwaysTransform)
        && Transform(text, out var xformed))
      {
        return SetText(xformed, true);
      }
      else
      {
        return SetText(text, false);
      }
    }

    public TextChange Set(TextPatch patch)
    {
      // Checked first, so a read-only container throws even when the patch would not apply.
      if (IsReadOnly) throw new ReadOnlyTextException();

      // A patch that cannot be applied leaves the text alone and returns NoChange without firing
      // OnTextChanged.
      if (GetText().TryPatch(patch, out var xformed))
      {
        var alwaysTransform = TextTransformPolicy.AlwaysTransform == TransformPolicy;
        if ((TextTransformPolicy.OnlyTransformOnPatch == TransformPolicy || alwaysTransform)
          && Transform(xformed, out var xformed2))
        {
          return SetText(xformed2, true);
        }
        else
        {
          return SetText(xformed, false);
        }
      }

      return TextChange.NoChange;
    }

    public TextChange Set(IEnumerable<TextPatch> patches)
    {
      if (IsReadOnly) throw new ReadOnlyTextException();

      var changed = false;
      var currentText = GetText();
      // Patches apply in sequence to the evolving text, so each one's positions refer to the
      // result of the earlier patches. Patches that fail are skipped rather than aborting the
      // batch.
      foreach (var patch in patches)
      {
        if (currentText.TryPatch(patch, out var xformed))
        {
          changed = true;
          currentText = xformed;
        }
      }

      // Transform and the change notification run once for the whole batch, not once per patch.
      if (changed)
      {
        var alwaysTransform = TextTransformPolicy.AlwaysTransform == TransformPolicy;
        if ((TextTransformPolicy.OnlyTransformOnPatch == TransformPolicy || alwaysTransform)
          && Transform(currentText, out var xformed))
        {
          return SetText(xformed, true);
        }
        else
        {
          return SetText(currentText, false);
        }
      }

      return TextChange.NoChange;
    }

    public TextChange Insert(string text, TextPosition position, out TextPosition afterInsert)
    {
      // Remains at position if either lookup below fails.
      afterInsert = position;
      var tchanged = Set(TextPatch.Insert(position, text));
      // Looked up in the updated text: the index of position plus the inserted length gives the
      // caret after the new text. For example, inserting "abc" at index 10 yields the position of
      // index 13.
      if (TryGetIndex(position, out var index)
        && TryGetPosition(index + text.Length, out var xformedEnd))
      {
        afterInsert = xformedEnd;
      }
      return tchanged;
    }

    public TextChange Remove(string text, TextPosition position)
    {
      // Only text.Length is used to find the end of the removed span; the characters are not
      // compared with the container's content.
      if (TryGetIndex(position, out var index)
        && TryGetPosition(index + text.Length, out var end))
      {
        return Set(TextPatch.Remove(position, end));
      }
      else
      {
        return TextChange.NoChange;
      }
    }

    // Searching/Finding located positions...

    public bool TryGetPosition(int index, out TextPosition position)
    {
      return GetText().TryGetPosition(index, out position);
    }

    public bool TryGetIndex(TextPosition position, out int index)
    {
      return GetText().TryGetIndex(position, out index);
    }

    public bool TryGetLine(int index, out string line)
    {
      return GetText().TryGetLine(index, out line);
    }

    public bool TryGetLine(TextPosition position, out string line)
    {
      return GetText().TryGetLine(position, out line);
    }

    public bool TryGetLastOpenParenthesis(int index, out int parenthesisIndex)
    {
      return GetText().TryGetLastOpenParenthesis(index, out parenthesisIndex);
    }

    public bool TryGetLastOpenParenthesis(TextPosition position, out int parenthesisIndex)
    {
      return GetText().TryGetLastOpenParenthesis(position, out parenthesisIndex);
    }

    // Computations

    public TextPosition GetLastPosition()
    {
      return GetText().GetLastPosition();
    }

    public TextPosition GetEndPosition()
    {
      return GetText().GetEndPosition();
    }

    public TextPatch GetPatchToPosition(TextPosition position)
    {
      return GetText().GetPatchToPosition(position);
    }

    // Search and Replace!

    public IEnumerable<TextSearchMatch> Search(ITextSearchCriteria criteria)
    {
      var text = GetText(); // One really stable text!
      // Matches are computed on the immutable snapshot, so later edits to the container do not
      // shift them.
      return criteria.GetMatches(text);
    }

    public bool ReplaceFirst(ITextSearchReplaceCriteria criteria)
    {
      return ReplaceFirst(criteria, out var match, out var range);
    }

    public bool ReplaceFirst(ITextSearchReplaceCriteria criteria, out TextRange range)
    {
      return ReplaceFirst(criteria, out var match, out range);
    }

    public bool ReplaceFirst(ITextSearchReplaceCriteria criteria, out TextSearchMatch match)
    {
      return ReplaceFirst(criteria, out match, out var range);
    }

    public bool ReplaceFirst(ITextSearchReplaceCriteria criteria, out TextSearchMatch match, out TextRange range)
    {
      // Both outputs stay null on every failure path: criteria that cannot replace, no match, or a
      // replace that changes nothing.
      match = null; range = null;
      if (criteria.CanReplace)
      {
        var text = GetText(); // One really stable text!
        var mfirst = criteria.GetMatches(text).FirstOrDefault();
        if (null != mfirst)
        {
          var success = Replace(mfirst, out range);
          match = success ? mfirst : null;
          return success;
        }
      }
      return false;
    }

    public bool ReplaceFirst(TextPosition position, ITextSearchReplaceCriteria criteria)
    {
      return ReplaceFirst(position, criteria, out var match, out var range);
    }

    public bool ReplaceFirst(TextPosition position, ITextSearchReplaceCriteria criteria, out TextRange range)
    {
      return ReplaceFirst(position, criteria, out var match, out range);
    }

    public bool ReplaceFirst(TextPosition position, ITextSearchReplaceCriteria criteria, out TextSearchMatch match)
    {
      return ReplaceFirst(position, criteria, out match, out var range);
    }

    public bool ReplaceFirst(TextPosition position, ITextSearchReplaceCriteria criteria, out TextSearchMatch match, out TextRange range)
    {
      match = null; range = null;
      if (criteria.CanReplace)
      {
        var text = GetText(); // One really stable text!
        // Skips matches that start before position, which gives a find-next-from-caret replace;
        // TextPosition's comparison decides the order.
        var mfirst = criteria.GetMatches(text).FirstOrDefault(m => m.Range.Start >= position);
        if (mfirst != null)
        {
          var success = Replace(mfirst, out range);
          match = success ? mfirst : null;
          return success;
        }
      }
      return false;
    }


    public bool Replace(ITextSearchReplaceCriteria criteria)
    {
      return Replace(criteria, out IEnumerable<TextSearchMatch> matches, out TextRange[] ranges);
    }

    public bool Replace(ITextSearchReplaceCriteria criteria, out TextRange[] ranges)
    {
      return Replace(criteria, out IEnumerable<TextSearchMatch> matches, out ranges);
    }

    public bool Replace(ITextSearchReplaceCriteria criteria, out IEnumerable<TextSearchMatch> matches)
    {
      return Replace(criteria, out matches, out TextRange[] ranges);
    }

    public bool Replace(ITextSearchReplaceCriteria criteria, out IEnumerable<TextSearchMatch> matches, out TextRange[] ranges)
    {
      matches = null; ranges = null;
      if (!criteria.CanReplace) return false;

      var text = GetText(); // One really stable text!
      var tmatches = criteria.GetMatches(text).ToArray();
      // The static Replace applies the matches back to front. The result goes through Set(string),
      // which may transform it per policy.
      if (Replace(GetText(), tmatches, out var xformed, out ranges))
      {
        var change = Set(xformed);
        matches = change.Success ? tmatches : null; // Its possible none were replaced...
        return change.Success;
      }

      return false;
    }

    public bool Replace(IEnumerable<TextSearchMatch> matches)
    {
      return Replace(matches, out TextRange[] xranges);
    }

    public bool Replace(IEnumerable<TextSearchMatch> matches, out TextRange[] ranges)
    {
      // ranges is set by the static helper before Set runs, so it can be non-null even when the
      // method returns false because the new text has the same signature.
      if (Replace(GetText(), matches, out var xformed, out ranges))
      {
        var change = Set(xformed);
        return change.Success;
      }

      return false;
    }

    public bool Replace(TextSearchMatch match)
    {
      return Replace(match, out TextRange xrange);
    }

    public bool Replace(TextSearchMatch match, out TextRange range)
    {
      var text = GetText(); // One really stable text!
      // TryReplace works on the snapshot, so the returned range refers to the replaced text.
      if (match.TryReplace(text, out var xformed, out range))
      {
        var change = Set(xformed);
        return change.Success; // Its possible none were replaced...
      }

      return false;
    }

    /// <summary>
    /// The default performs no transform. An override returns true with xformed set to have its
    /// rewrite stored and reported as TextSetTransformed.
    /// </summary>
    protected virtual bool Transform(string text, out string xformed)
    {
      xformed = null;
      return false;
    }
    #endregion

    #region For Our Children...

    protected string GetText()
    {
      try
      {
        m_textLock.EnterReadLock();
        // Strings are immutable, so the reference returned after the lock is released is a stable
        // snapshot.
        return m_text;
      }
      finally
      {
        if (m_textLock.IsReadLockHeld) m_textLock.ExitReadLock();
      }
    }

    protected TextChange SetText(string text, bool transform)
    {
      if (IsReadOnly) throw new ReadOnlyTextException();

      // A null text counts as no change rather than clearing the container.
      if (null == text) return TextChange.NoChange;

      // When the new text has the current signature, the write is skipped and no event is raised.
      if (Signature == StorageCharData.ComputeSignature(text))
      {
        return TextChange.NoChange;
      }

      try
      {
        m_textLock.EnterWriteLock();
        m_text = text ?? string.Empty;
        Signature = StorageCharData.ComputeSignature(m_text);
      }
      finally
      {
        if (m_textLock.IsWriteLockHeld) m_textLock.ExitWriteLock();
      }

      // OnTextChanged runs after the write lock is released, so handlers can read the text.
      var change = transform ? TextChange.TextSetTransformed : TextChange.TextSet;
      OnTextChanged(change);
      return change;
    }

    protected abstract void OnTextReadOnlyChanged();

    protected abstract void OnTextChanged(TextChange args);

    protected static bool Replace(string text, IEnumerable<TextSearchMatch> matches, out string xformed, out TextRange[] xranges)
    {
      var ranges = new List<TextRange>();
      var success = false;
      // Working from the last match backward keeps the positions of earlier, not yet replaced
      // matches valid while the text grows or shrinks.
      foreach (var match in matches.OrderByDescending(m => m.Range.Start))
      {
        if (match.TryReplace(text, out var txt, out var range))
        {
          // Gotta do a bunch of heroics to compute new match offsets...
          // Since we replace at the end and then move backward...
          FixRanges(text, txt, ranges, txt.Length - text.Length);
          text = txt;
          // Ranges are collected in descending order and reversed at the end, so xranges follows
          // text order. In index terms, replacing both X in "aXbX" with "YY" first gives "aXbYY"
          // with range 3–5. It then gives "aYYbYY" with offset 1, which moves that range to 4–6
          // and adds 1–3.
          ranges.Add(range);
          success = true;
        }
      }
      ranges.Reverse();
      // With no successful replacement, both outputs are null and the method returns false.
      xformed = success ? text : null;
      xranges = success ? ranges.ToArray() : null;
      return success;
    }

    // So we do a bunch of heroics around replace because:
    // 1) we work in TextPosition and need indexes to compute offsets.
    // 2) we replace at the end of text and move backward to keep the indexes held.
    // 3) we want to update all the find/replaces even after we replace.
    protected static void FixRanges(string text, string xformedText, List<TextRange> ranges, int offset)
    {
      for (var r = ranges.Count - 1; r >= 0; r--) // From end...
      {
        var range = ranges[r];
        TextRange xrange;
        // Every range recorded so far lies after the current match. Its positions are converted to
        // indexes in the old text, shifted by offset, and turned back into positions in
        // xformedText.
        text.TryGetIndex(range.Start, out var xstart);
        xstart += offset;
        // An end that cannot be resolved in either text collapses the range to an empty one at its
        // start.
        if (text.TryGetIndex(range.End, out var xend))
        {
          xend += offset;
        }
        else 
        {
          xend = xstart;
        }
        xformedText.TryGetPosition(xstart, out var xstartPos);
        if (xformedText.TryGetPosition(xend, out var xendPos))
        {
          xrange = new TextRange(xstartPos, xendPos);
        }
        else
        {
          xrange = new TextRange(xstartPos, xstartPos);
        }
        ranges[r] = xrange;
      }
    }
    #endregion

    #region Operators
    /// <summary>
    /// Returns the same locked snapshot as GetText.
    /// </summary>
    public static implicit operator string(TextContainer ct) => ct.GetText();

    public static bool operator !=(TextContainer left, TextContainer right) => !(left == right);

    /// <summary>
    /// Null on the left equals only null; otherwise the virtual Equals compares signatures.
    /// </summary>
    public static bool operator ==(TextContainer left, TextContainer right)
    {
      if (ReferenceEquals(left, null))
      {
        return ReferenceEquals(right, null);
      }
      else
      {
        return left.Equals(right);
      }
    }

    #endregion

    #region IEquatable

    public virtual bool Equals(TextContainer other)
    {
      if (ReferenceEquals(other, null)) return false;

      // Containers with the same signature are equal regardless of their runtime type or read-only
      // state.
      return Signature.Equals(other.Signature);
    }

    public override bool Equals(object obj)
    {
      if (obj is null) return false;

      if (ReferenceEquals(this, obj)) return true;

      return Equals(obj as TextContainer);
    }

    public override int GetHashCode()
    {
      return Signature.GetHashCode();
    }

    #endregion
  }
}
