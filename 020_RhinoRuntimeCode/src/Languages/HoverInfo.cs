using System;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Languages
{

    /// <summary>
    /// Represents hovering info to be shown
    /// when hoving over code.
    /// </summary>
    public sealed class HoverInfo
    {
        /// <summary>
        /// Only Empty uses this constructor, and it is the only way to get an instance with empty
        /// Text, because the public constructors reject it.
        /// </summary>
        private HoverInfo()
        {
        }

        /// <summary>
        /// Constructs a new <see cref="HoverInfo"/> instance
        /// with the specified <paramref name="text"/>.
        /// </summary>
        /// <param name="text">Text to show in show when hovering over text.</param>
        /// <exception cref="ArgumentNullException"/>
        public HoverInfo(string text)
        {
            // Empty text is rejected too, with ArgumentNullException.
            if (string.IsNullOrEmpty(text))
            {
                throw new ArgumentNullException(nameof(text));
            }

            Text = text;
        }

        /// <summary>
        /// Constructs a new <see cref="HoverInfo"/> instance
        /// with the specified <paramref name="text"/> and
        /// <paramref name="range"/> text range of the code
        /// being hovered over.
        /// </summary>
        /// <param name="text">Text to show in show when hovering over text.</param>
        /// <param name="range">The text range of the code the text is specified for.</param>
        /// <exception cref="ArgumentNullException"/>
        public HoverInfo(string text, TextRange range) : this(text)
        {
            // The text check in this(text) runs first, so a bad text is reported before a null
            // range.
            if (range is null)
            {
                throw new ArgumentNullException(nameof(range));
            }

            Range = range ?? TextRange.Empty;
        }

        /// <summary>
        /// The text to show when hovering over
        /// code.
        /// </summary>
        public string Text { get; } = string.Empty;

        /// <summary>
        /// A range if the code to which <see cref="Text"/> applies.
        /// Or <see cref="TextRange.Empty"/> if all code or no code should
        /// be considered.
        /// </summary>
        public TextRange Range { get; } = TextRange.Empty;

        public static HoverInfo Empty { get; } = new HoverInfo();

        /// <summary>
        /// Null-safe: two nulls are equal, while null and non-null are not.
        /// </summary>
        public static bool operator==(HoverInfo l, HoverInfo r)
        {
            return l is null ? r is null : l.Equals(r);
        }

        public static bool operator!=(HoverInfo l, HoverInfo r)
        {
            return l is null ? !(r is null) : !l.Equals(r);
        }

        public bool Equals(HoverInfo other)
        {
            // Range is compared with TextRange's == operator.
            return !(other is null) && Text == other.Text && Range == other.Range;
        }

        public override bool Equals(object? obj)
        {
            return obj is HoverInfo h && Equals(h);
        }

        public override int GetHashCode()
        {
            // Only Text is hashed; Equals also requires Text to match, so equal instances share a
            // hash code.
            return Text.GetHashCode();
        }
    }
}
