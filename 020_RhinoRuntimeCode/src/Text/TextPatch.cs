/*
 * An immutable edit: a range plus replacement text, applied by TryPatch in TextExtensions. Insert
 * uses a range starting and ending at one position, Remove uses empty text, and None uses the None
 * position for both ends.
 */
using Rhino.Runtime.Code.Serialization;
using System;
using System.Linq;

namespace Rhino.Runtime.Code.Text
{
	public class TextPatch
	{
		public static TextPatch Insert(TextPosition at, string text) => new TextPatch(at, text);
		public static TextPatch Replace(TextPosition from, TextPosition to, string text) => new TextPatch(from, to, text);
		public static TextPatch Replace(TextRange range, string text) => new TextPatch(range, text);
		public static TextPatch Remove(TextPosition from, TextPosition to) => new TextPatch(from, to, string.Empty);
		public static TextPatch Remove(TextRange range) => new TextPatch(range, string.Empty);
		public static TextPatch None { get; } = new TextPatch(TextPosition.None, TextPosition.None, string.Empty);

		public TextRange Range { get; } = TextRange.Empty;
		public string Text { get; } = string.Empty;

		protected TextPatch(TextRange range, string text)
		{
			Range = range;
			Text = text;
		}

		protected TextPatch(TextPosition position, string text) : this(new TextRange(position, position), text) { }
		protected TextPatch(TextPosition start, TextPosition end, string text) : this(new TextRange(start, end), text) { }

		/// <summary>
		/// Null-safe: two nulls are equal.
		/// </summary>
		public static bool operator ==(TextPatch l, TextPatch r) => (object)l != null ? l.Equals(r) : (object)r == null;
		public static bool operator !=(TextPatch l, TextPatch r) => !(l == r);
		public bool Equals(TextPatch other)
		{
			if ((object)other == null) return false;
			return Range.Equals(other.Range) && Text == other.Text;
		}
		public override bool Equals(object obj)
		{
			if (obj == null) return false;
			if (ReferenceEquals(this, obj)) return true;
			return this.Equals(obj as TextPatch);
		}
		/// <summary>
		/// Text is left out of the hash, so patches differing only in text share a hash but are not
		/// equal.
		/// </summary>
		public override int GetHashCode() => Range.GetHashCode();
	}
}
