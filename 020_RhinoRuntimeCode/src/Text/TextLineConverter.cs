/*
 * Maps line numbers through recorded line moves: each Move is placed against the running sum of
 * earlier moves, End sets the last convertible line, and Convert returns None for lines inside a
 * moved block or past that line and shifts lines after a block by its offset. Lines before every
 * block stay as they are.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Text
{
	public class TextLineConverter : TextPositionConverter
	{
		private struct LineMove
		{
			public int StartLine;
			public int EndLine;
			public int Move;
			public int Offset;
		}

		private readonly List<LineMove> _moves = new List<LineMove>();
		private int _lastLine;

		public void Move(int lineno, int move)
		{
			if (lineno == 0 || move == 0) return;
			int offset = _moves.Sum(m => m.Move) + move;
			int itemno = lineno + offset;
			int itemno2 = move > 0 ? itemno - move : itemno;
			var lm = new LineMove
			{
				EndLine = itemno > itemno2 ? itemno : itemno2,
				StartLine = itemno2 >= 0 ? itemno2 : 0,
				Move = move,
				Offset = -offset
			};
			_lastLine = lm.EndLine;
			_moves.Add(lm);
		}

		public void End(int lineno)
		{
			int offset = _moves.Sum(m => m.Move);
			int itemno = lineno + offset;
			_lastLine = itemno > 0 ? itemno : 0;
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
			if (position.LineNumber > _lastLine) return TextPosition.None;

			// Blocks are tried from the highest end line, so the nearest block above a line
			// decides.
			foreach (var move in _moves.OrderByDescending(m => m.EndLine))
			{
				if (position.LineNumber < move.EndLine &&
					position.LineNumber >= move.StartLine) // in move range, cannot be converted
				{
					return TextPosition.None;
				}
				else if (position.LineNumber >= move.EndLine) // after move, apply offset
				{
					return new TextPosition(position.LineNumber + move.Offset, position.ColumnNumber);
				}
			}

			return position;
		}
	}
}
