using System;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Languages
{

    /// <summary>
    /// Represets a code completion item.
    /// </summary>
    public readonly struct CompletionInfo : IEquatable<CompletionInfo>
    {
        /// <summary>
        /// The text to insert in place of
        /// the <see cref="Range"/>.
        /// </summary>
        public string Text { get; }

        /// <summary>
        /// The additional text for details.
        /// </summary>
        public string Detail { get; }

        /// <summary>
        /// The detailed description.
        /// </summary>
        public string Description { get; }

        /// <summary>
        /// Text used for orderring items in
        /// the completion list.
        /// </summary>
        public string SortText { get; }

        /// <summary>
        /// Text used to filter items for additional
        /// completions.
        /// </summary>
        public string FilterText { get; }

        /// <summary>
        /// The text that is actually inserted
        /// upon committing <see cref="CompletionInfo"/>.
        /// </summary>
        public string CommitText { get; }

        /// <summary>
        /// The <see cref="CompletionKind"/> of
        /// this <see cref="CompletionInfo"/>.
        /// </summary>
        public CompletionKind Kind { get; }

        /// <summary>
        /// The range in which <see cref="CommitText"/>
        /// is inserted. A <see langword="null"/> value
        /// causes the text to be inserted at the end of
        /// the last word.
        /// </summary>
        public TextRange Range { get; }

        /// <summary>
        /// Constructs a new <see cref="CompletionInfo"/> with the
        /// specified parameters.
        /// </summary>
        /// <param name="text">The text to insert in place of <paramref name="range"/>.</param>
        /// <param name="detail">The additional text for details.</param>
        /// <param name="description">The detailed description.</param>
        /// <param name="sortText">Text used for orderring items in the completion list.</param>
        /// <param name="filterText">Text used to filter items for additional completions.</param>
        /// <param name="commitText">The text that is actually inserted upon committing <see cref="CompletionInfo"/>.</param>
        /// <param name="kind">The <see cref="CompletionKind"/> of  this <see cref="CompletionInfo"/>.</param>
        /// <param name="range">
        /// The range in which <paramref name="commitText"/> is inserted. <see langword="null"/> or <see cref="TextRange.Empty"/>
        /// causes the text to be inserted at the end of the last word.
        /// </param>
        /// <exception cref="ArgumentNullException"/>
        public CompletionInfo(
            string text,
            string? detail,
            string? description,
            string sortText,
            string filterText,
            string commitText,
            CompletionKind kind,
            TextRange? range
        )
        {
            // All other constructors chain here. Null and empty strings are both rejected with
            // ArgumentNullException, for text, sortText, filterText and commitText alike.
            if (string.IsNullOrEmpty(text))
            {
                throw new ArgumentNullException(nameof(text));
            }

            // Overloads without sortText pass text in its place, so they can only fail here when
            // text has already failed.
            if (string.IsNullOrEmpty(sortText))
            {
                throw new ArgumentNullException(nameof(sortText));
            }

            // Overloads without filterText pass text, so FilterText then equals Text.
            if (string.IsNullOrEmpty(filterText))
            {
                throw new ArgumentNullException(nameof(filterText));
            }

            // Overloads without commitText pass text, so CommitText then equals Text.
            if (string.IsNullOrEmpty(commitText))
            {
                throw new ArgumentNullException(nameof(commitText));
            }

            Text = text;
            // Detail and Description are optional; null becomes an empty string. An item made
            // through a constructor never holds null here, but default(CompletionInfo) skips the
            // constructor and keeps null strings.
            Detail = detail ?? string.Empty;
            Description = description ?? string.Empty;
            SortText = sortText;
            FilterText = filterText;
            CommitText = commitText;
            Kind = kind;
            // A null range is stored as TextRange.Empty, so Range is never null on a constructed
            // item. Overloads without a range pass TextRange.Empty directly.
            Range = range ?? TextRange.Empty;
        }

        /// <summary>
        /// Constructs a new <see cref="CompletionInfo"/> with the
        /// specified parameters.
        /// </summary>
        /// <param name="text">The text to insert.</param>
        /// <param name="detail">The additional text for details.</param>
        /// <param name="description">The detailed description.</param>
        /// <param name="sortText">Text used for orderring items in the completion list.</param>
        /// <param name="filterText">Text used to filter items for additional completions.</param>
        /// <param name="commitText">The text that is actually inserted upon committing <see cref="CompletionInfo"/>.</param>
        /// <param name="kind">The <see cref="CompletionKind"/> of  this <see cref="CompletionInfo"/>.</param>
        /// <exception cref="ArgumentNullException"/>
        public CompletionInfo(
            string text,
            string? detail,
            string? description,
            string sortText,
            string filterText,
            string commitText,
            CompletionKind kind
        ) : this(text, detail, description, sortText, filterText, commitText, kind, TextRange.Empty)
        {
        }

        /// <summary>
        /// Constructs a new <see cref="CompletionInfo"/> with the
        /// specified parameters.
        /// </summary>
        /// <param name="text">The text to insert in place of <paramref name="range"/>.</param>
        /// <param name="detail">The additional text for details.</param>
        /// <param name="description">The detailed description.</param>
        /// <param name="sortText">Text used for orderring items in the completion list.</param>
        /// <param name="commitText">The text that is actually inserted upon committing <see cref="CompletionInfo"/>.</param>
        /// <param name="kind">The <see cref="CompletionKind"/> of  this <see cref="CompletionInfo"/>.</param>
        /// <param name="range">
        /// The range in which <paramref name="commitText"/> is inserted. <see langword="null"/> or <see cref="TextRange.Empty"/>
        /// causes the text to be inserted at the end of the last word.
        /// </param>
        /// <exception cref="ArgumentNullException"/>
        public CompletionInfo(
            string text,
            string? detail,
            string? description,
            string sortText,
            string commitText,
            CompletionKind kind,
            TextRange? range
        ) : this(text, detail, description, sortText, text, commitText, kind, range)
        {
        }

        /// <summary>
        /// Constructs a new <see cref="CompletionInfo"/> with the
        /// specified parameters.
        /// </summary>
        /// <param name="text">The text to insert.</param>
        /// <param name="detail">The additional text for details.</param>
        /// <param name="description">The detailed description.</param>
        /// <param name="sortText">Text used for orderring items in the completion list.</param>
        /// <param name="commitText">The text that is actually inserted upon committing <see cref="CompletionInfo"/>.</param>
        /// <param name="kind">The <see cref="CompletionKind"/> of  this <see cref="CompletionInfo"/>.</param>
        /// <exception cref="ArgumentNullException"/>
        public CompletionInfo(
            string text,
            string? detail,
            string? description,
            string sortText,
            string commitText,
            CompletionKind kind
        ) : this(text, detail, description, sortText, text, commitText, kind, TextRange.Empty)
        {
        }

        /// <summary>
        /// Constructs a new <see cref="CompletionInfo"/> with the
        /// specified parameters.
        /// </summary>
        /// <param name="text">The text to insert in place of <paramref name="range"/>.</param>
        /// <param name="detail">The additional text for details.</param>
        /// <param name="description">The detailed description.</param>
        /// <param name="sortText">Text used for orderring items in the completion list.</param>
        /// <param name="kind">The <see cref="CompletionKind"/> of  this <see cref="CompletionInfo"/>.</param>
        /// <param name="range">
        /// The range in which <paramref name="text"/> is inserted. <see langword="null"/> or <see cref="TextRange.Empty"/>
        /// causes the text to be inserted at the end of the last word.
        /// </param>
        /// <exception cref="ArgumentNullException"/>
        public CompletionInfo(
            string text,
            string? detail,
            string? description,
            string sortText,
            CompletionKind kind,
            TextRange? range
        ) : this(text, detail, description, sortText, text, text, kind, range)
        {
        }

        /// <summary>
        /// Constructs a new <see cref="CompletionInfo"/> with the
        /// specified parameters.
        /// </summary>
        /// <param name="text">The text to insert.</param>
        /// <param name="detail">The additional text for details.</param>
        /// <param name="description">The detailed description.</param>
        /// <param name="sortText">Text used for orderring items in the completion list.</param>
        /// <param name="kind">The <see cref="CompletionKind"/> of  this <see cref="CompletionInfo"/>.</param>
        /// <exception cref="ArgumentNullException"/>
        public CompletionInfo(
            string text,
            string? detail,
            string? description,
            string sortText,
            CompletionKind kind
        ) : this(text, detail, description, sortText, text, text, kind, TextRange.Empty)
        {
        }

        /// <summary>
        /// Constructs a new <see cref="CompletionInfo"/> with the
        /// specified parameters.
        /// </summary>
        /// <param name="text">The text to insert in place of <paramref name="range"/>.</param>
        /// <param name="detail">The additional text for details.</param>
        /// <param name="description">The detailed description.</param>
        /// <param name="kind">The <see cref="CompletionKind"/> of  this <see cref="CompletionInfo"/>.</param>
        /// <param name="range">
        /// The range in which <paramref name="text"/> is inserted. <see langword="null"/> or <see cref="TextRange.Empty"/>
        /// causes the text to be inserted at the end of the last word.
        /// </param>
        /// <exception cref="ArgumentNullException"/>
        public CompletionInfo(
            string text,
            string? detail,
            string? description,
            CompletionKind kind,
            TextRange? range
        ) : this(text, detail, description, text, text, text, kind, range)
        {
        }

        /// <summary>
        /// Constructs a new <see cref="CompletionInfo"/> with the
        /// specified parameters.
        /// </summary>
        /// <param name="text">The text to insert.</param>
        /// <param name="detail">The additional text for details.</param>
        /// <param name="description">The detailed description.</param>
        /// <param name="kind">The <see cref="CompletionKind"/> of  this <see cref="CompletionInfo"/>.</param>
        /// <exception cref="ArgumentNullException"/>
        public CompletionInfo(
            string text,
            string? detail,
            string? description,
            CompletionKind kind
        ) : this(text, detail, description, text, text, text, kind, TextRange.Empty)
        {
        }

        /// <summary>
        /// Constructs a new <see cref="CompletionInfo"/> with the
        /// specified parameters.
        /// </summary>
        /// <param name="text">The text to insert in place of <paramref name="range"/>.</param>
        /// <param name="kind">The <see cref="CompletionKind"/> of  this <see cref="CompletionInfo"/>.</param>
        /// <param name="range">
        /// The range in which <paramref name="text"/> is inserted. <see langword="null"/> or <see cref="TextRange.Empty"/>
        /// causes the text to be inserted at the end of the last word.
        /// </param>
        /// <exception cref="ArgumentNullException"/>
        public CompletionInfo(
            string text,
            CompletionKind kind,
            TextRange? range
        ) : this(text, string.Empty, string.Empty, text, text, text, kind, range)
        {
        }

        /// <summary>
        /// Constructs a new <see cref="CompletionInfo"/> with the
        /// specified parameters.
        /// </summary>
        /// <param name="text">The text to insert.</param>
        /// <param name="kind">The <see cref="CompletionKind"/> of  this <see cref="CompletionInfo"/>.</param>
        /// <exception cref="ArgumentNullException"/>
        public CompletionInfo(
            string text,
            CompletionKind kind
        ) : this(text, string.Empty, string.Empty, text, text, text, kind, TextRange.Empty)
        {
        }

        public static bool operator==(CompletionInfo l, CompletionInfo r)
        {
            return l.Equals(r);
        }

        public static bool operator!=(CompletionInfo l, CompletionInfo r)
        {
            return !l.Equals(r);
        }

        /// <summary>
        /// Detail, FilterText and Range take no part in equality, so two items that differ only in
        /// those compare equal. Strings are compared by value.
        /// </summary>
        public bool Equals(CompletionInfo other)
        {
            return Text == other.Text && Description == other.Description && SortText == other.SortText && CommitText == other.CommitText && Kind == other.Kind;
        }

        public override bool Equals(object? obj)
        {
            return obj is CompletionInfo e && Equals(e);
        }

        /// <summary>
        /// Only Text and Kind are hashed, and Equals compares both, so equal items always share a
        /// hash code.
        /// </summary>
        public override int GetHashCode()
        {
            // 17 * 23 = 391, then (391 + hash(Text)) * 23 + hash(Kind). unchecked lets the
            // products wrap on overflow instead of throwing, even in a checked build.
            return unchecked((17 * 23 + Text.GetHashCode()) * 23 + Kind.GetHashCode());
        }
    }
}
