/*
 * Adds a fixed offset to each position's line, keeping the column; None stays None.
 */
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Text
{
	public class TextLineShiftConverter : TextPositionConverter
	{
		private readonly int _offset;

		public TextLineShiftConverter(int offset)
		{
			_offset = offset;
		}

		public override IDictionary<TextPosition, TextPosition> Convert(IEnumerable<TextPosition> positions)
		{
			var dict = new Dictionary<TextPosition, TextPosition>();
			foreach (var position in positions)
			{
				dict[position] = Convert(position);
			}
			return dict;
		}

		public override TextPosition Convert(TextPosition position)
		{
			if (TextPosition.None == position) return TextPosition.None;
			return new TextPosition(position.LineNumber + _offset, position.ColumnNumber);
		}
	}
}
