/*
 * A 1-based line and column that orders by line, then column. Constructors raise values below 1 to
 * 1; the setters do not. It parses "line:column", "[line:column]" or "line" and serializes as line
 * and column fields.
 */
using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Text
{
	public class TextPosition : IEquatable<TextPosition>, IComparable<TextPosition>, ISerializable
	{
		public const char SEPARATOR = ':';

		public static TextPosition Start { get; } = new TextPosition();
		/// <summary>
		/// Built through setters, so 0,0 avoids the clamping.
		/// </summary>
		public static TextPosition None { get; } = new TextPosition { LineNumber = 0, ColumnNumber = 0 };

		public int LineNumber { get; set; } = 1;

		public int ColumnNumber { get; set; } = 1;

		[DataConstructor]
		protected TextPosition() { }
		public TextPosition(int lineNo)
		{
			SetPosition(lineNo, 1);
		}
		public TextPosition(int lineNo, int columnNo)
		{
			SetPosition(lineNo, columnNo);
		}
		public TextPosition(string repr)
		{
			if (string.IsNullOrWhiteSpace(repr)) throw new ArgumentNullException(nameof(repr));
			if (TextPosition.TryParse(repr, out TextPosition position))
				SetPosition(position);
			else
				throw new ArgumentException("Position string must be formatted as line:column or [line:column]", nameof(repr));
		}
		/// <summary>
		/// Roslyn lines and characters start at 0, hence the plus one.
		/// </summary>
		public TextPosition(Microsoft.CodeAnalysis.FileLinePositionSpan span)
		{
			SetPosition(span.StartLinePosition.Line + 1, span.StartLinePosition.Character + 1);
		}
		public TextPosition(TextPosition position)
		{
			SetPosition(position);
		}

		/// <summary>
		/// "[3:7]" gives [3:7], "12" gives [12:1]. Failure returns false and leaves Start.
		/// </summary>
		public static bool TryParse(string repr, out TextPosition position)
		{
			position = TextPosition.Start;
			var coords = repr.Split(SEPARATOR);
			if (coords.Length == 2 &&
				int.TryParse(coords[0].TrimStart('['), out int line) &&
				int.TryParse(coords[1].TrimEnd(']'), out int column))
			{
				position = new TextPosition(line, column);
				return true;
			}
			else if (int.TryParse(repr, out line))
			{
				position = new TextPosition(line);
				return true;
			}
			return false;
		}

		public TextPosition FromLine(int columnNo = 1) => new TextPosition(LineNumber, columnNo);
		public TextPosition FromColumn(int lineNo = 1) => new TextPosition(lineNo, ColumnNumber);

		protected void SetPosition(int lineNo, int columnNo)
		{
			LineNumber = lineNo > 0 ? lineNo : 1;
			ColumnNumber = columnNo > 0 ? columnNo : 1;
		}
		protected void SetPosition(TextPosition position) => SetPosition(position.LineNumber, position.ColumnNumber);

		/// <summary>
		/// Columns below 1 clamp: [2:3] + -5 gives [2:1].
		/// </summary>
		public static TextPosition operator +(TextPosition l, int column) => new TextPosition(l.LineNumber, l.ColumnNumber + column);

		public static bool operator >(TextPosition l, TextPosition r) =>
			l.LineNumber > r.LineNumber || l.LineNumber == r.LineNumber && l.ColumnNumber > r.ColumnNumber;

		public static bool operator >=(TextPosition l, TextPosition r) => l > r || l.Equals(r);

		public static bool operator <(TextPosition l, TextPosition r) =>
			l.LineNumber < r.LineNumber || l.LineNumber == r.LineNumber && l.ColumnNumber < r.ColumnNumber;

		public static bool operator <=(TextPosition l, TextPosition r) => l < r || l.Equals(r);

		public static bool operator !=(TextPosition left, TextPosition right) => !(left == right);

		public static bool operator ==(TextPosition left, TextPosition right)
		{
			if ((object)left == null) return (object)right == null;
			return left.Equals(right);
		}

		public virtual int CompareTo(TextPosition other)
		{
			if ((object)other == null) return 1;
			var line = LineNumber.CompareTo(other.LineNumber);
			if (line == 0)
				return ColumnNumber.CompareTo(other.ColumnNumber);
			return line;
		}
		public virtual bool Equals(TextPosition other)
		{
			if ((object)other == null) return false;
			return LineNumber == other.LineNumber && ColumnNumber == other.ColumnNumber;
		}
		public override bool Equals(object obj)
		{
			if (obj == null) return false;
			if (ReferenceEquals(this, obj)) return true;
			return this.Equals(obj as TextPosition);
		}
		/// <summary>
		/// Line only, so positions on one line share a hash, still consistent with Equals.
		/// </summary>
		public override int GetHashCode() => LineNumber;
		public override string ToString() => $"[{LineNumber}{SEPARATOR}{ColumnNumber}]";

		public virtual void Read(IReader reader)
		{
			if (reader.TryReadInt32("line", out int lineno))
				LineNumber = lineno > 0 ? lineno : 1;
			if (reader.TryReadInt32("column", out int colno))
				ColumnNumber = colno > 0 ? colno : 1;
		}

		/// <summary>
		/// Only values above 1 are written; Read keeps the default 1 for missing fields, so [1:5]
		/// round-trips.
		/// </summary>
		public virtual void Write(IWriter writer)
		{
			if (LineNumber > 1)
				writer.WriteInt32("line", LineNumber);
			if (ColumnNumber > 1)
				writer.WriteInt32("column", ColumnNumber);
		}
	}
}
