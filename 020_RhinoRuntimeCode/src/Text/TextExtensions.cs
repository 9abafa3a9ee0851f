/*
 * Helpers for source text: detecting and adding byte-order marks, splitting and measuring lines,
 * converting between string indices and 1-based TextPosition values, building and applying
 * TextPatch edits, and finding tokens, open parentheses, imported namespaces and leading directive
 * lines. Position lookups walk the string and count only '\n' as a line break, so '\r' takes a
 * column. Position overloads resolve to an index with TryGetIndex and then call their index twin.
 * The static separators and regexes are only read, so calls share them.
 */
using System.Linq;
using System.Text;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Runtime.CompilerServices;

namespace Rhino.Runtime.Code.Text
{
	public static class TextExtensions
	{
		/// <summary>
		/// "\r\n" must come before "\r" so String.Split takes a CRLF pair as one separator;
		/// reversed, "a\r\nb" would split into "a", "" and "b".
		/// </summary>
		static readonly string[] s_newLineStrs = new[] { "\r\n", "\r", "\n" };
		/// <summary>
		/// Order matters: a trailing "\r\n" is removed before a bare "\n" is tested.
		/// </summary>
		static readonly string[] s_trimEndStrs = new[] { "\r\n", "\n" };

		/// <summary>
		/// A token starts with a letter and continues with letters, digits or dots, so "math.sqrt2"
		/// is one token.
		/// </summary>
		static readonly Regex s_tokens = new Regex(@"[\s]?(?<token>[a-zA-Z]+[a-zA-Z0-9\.]*)");
		/// <summary>
		/// Multiline anchors ^ at each line start, so indented lines never match; "using
		/// System.Text;" captures "System.Text".
		/// </summary>
		static readonly Regex s_namespaceFinder = new Regex(@"^(using|import)\s+(?<namespace>[^;\r\n]+)", RegexOptions.Multiline);
		/// <summary>
		/// Matches lines such as "#! python3" or "// #r: x": optional "//" and one whitespace
		/// character, then '#', an optional '!' and at least one more character.
		/// </summary>
		static readonly Regex s_directiveFinder = new Regex(@"^(?:\/\/)?[\s]?\#\!?.+");

		#region Encoding

		/// <summary>
		/// Each of these pairs a fixed mark with a .NET encoding: GetBytes puts the mark in front,
		/// and GetString drops that many leading bytes without checking them, so its input should
		/// begin with the mark. Other Encoding members come from the UnicodeEncoding base.
		/// </summary>
		public class UTF7BOMEncoding : UnicodeEncoding
		{
			public static byte[] BOM { get; } = new byte[] { 0x2B, 0x2F, 0x76 };
			public static bool MatchesMark(byte[] bytes) => bytes.Length >= 3 && bytes[0] == BOM[0] && bytes[1] == BOM[1] && bytes[2] == BOM[2];

			public override string GetString(byte[] bytes) => Encoding.UTF7.GetString(StripBOM(bytes, 3));
			public override byte[] GetBytes(string s) => Encoding.UTF7.GetBytes(s).PrefixBOM(BOM);
		}

		public class UTF8BOMEncoding : UnicodeEncoding
		{
			public static byte[] BOM { get; } = new byte[] { 0xEF, 0xBB, 0xBF };
			public static bool MatchesMark(byte[] bytes) => bytes.Length >= 3 && bytes[0] == BOM[0] && bytes[1] == BOM[1] && bytes[2] == BOM[2];

			public override string GetString(byte[] bytes) => Encoding.UTF8.GetString(StripBOM(bytes, 3));
			public override byte[] GetBytes(string s) => Encoding.UTF8.GetBytes(s).PrefixBOM(BOM);
		}

		public class UTF16LEBOMEncoding : UnicodeEncoding
		{
			public static byte[] BOM { get; } = new byte[] { 0xFF, 0xFE };
			public static bool MatchesMark(byte[] bytes) => bytes.Length >= 2 && bytes[0] == BOM[0] && bytes[1] == BOM[1];

			public override string GetString(byte[] bytes) => Encoding.Unicode.GetString(StripBOM(bytes, 2));
			public override byte[] GetBytes(string s) => Encoding.Unicode.GetBytes(s).PrefixBOM(BOM);
		}

		public class UTF16BEBOMEncoding : UnicodeEncoding
		{
			public static byte[] BOM { get; } = new byte[] { 0xFE, 0xFF };
			public static bool MatchesMark(byte[] bytes) => bytes.Length >= 2 && bytes[0] == BOM[0] && bytes[1] == BOM[1];

			public override string GetString(byte[] bytes) => Encoding.BigEndianUnicode.GetString(StripBOM(bytes, 2));
			public override byte[] GetBytes(string s) => Encoding.BigEndianUnicode.GetBytes(s).PrefixBOM(BOM);
		}

		public class UTF32LEBOMEncoding : UnicodeEncoding
		{
			public static byte[] BOM { get; } = new byte[] { 0xFF, 0xFE, 0, 0 };
			public static bool MatchesMark(byte[] bytes) => bytes.Length >= 4 && bytes[0] == BOM[0] && bytes[1] == BOM[1] && bytes[2] == BOM[2] && bytes[3] == BOM[3];

			public override string GetString(byte[] bytes) => Encoding.UTF32.GetString(StripBOM(bytes, 4));
			public override byte[] GetBytes(string s) => Encoding.UTF32.GetBytes(s).PrefixBOM(BOM);
		}

		public class UTF32BEBOMEncoding : UnicodeEncoding
		{
			public static byte[] BOM { get; } = new byte[] { 0, 0, 0xFE, 0xFF };
			public static bool MatchesMark(byte[] bytes) => bytes.Length >= 4 && bytes[0] == BOM[0] && bytes[1] == BOM[1] && bytes[2] == BOM[2] && bytes[3] == BOM[3];

			/// <summary>
			/// A separate big-endian instance, since Encoding.UTF32 is little-endian.
			/// </summary>
			readonly Encoding _encoding = new UTF32Encoding(bigEndian: true, byteOrderMark: true);

			public override string GetString(byte[] bytes) => _encoding.GetString(StripBOM(bytes, 4));
			public override byte[] GetBytes(string s) => _encoding.GetBytes(s).PrefixBOM(BOM);
		}

		public static Encoding UTF7BOM { get; } = new UTF7BOMEncoding();
		public static Encoding UTF8BOM { get; } = new UTF8BOMEncoding();

		public static Encoding UTF16LEBOM { get; } = new UTF16LEBOMEncoding();
		public static Encoding UTF16BEBOM { get; } = new UTF16BEBOMEncoding();

		public static Encoding UTF32LEBOM { get; } = new UTF32LEBOMEncoding();
		public static Encoding UTF32BEBOM { get; } = new UTF32BEBOMEncoding();

		/// <summary>
		/// Returns the encoding whose mark starts the bytes, else defaultEncoding. UTF-32 LE is
		/// tested before UTF-16 LE because its first two bytes equal the UTF-16 LE mark.
		/// </summary>
		public static Encoding GetEncoding(this byte[] bytes, Encoding defaultEncoding)
		{
			if (UTF7BOMEncoding.MatchesMark(bytes)) return UTF7BOM;
			if (UTF8BOMEncoding.MatchesMark(bytes)) return UTF8BOM;
			if (UTF32LEBOMEncoding.MatchesMark(bytes)) return UTF32LEBOM;
			if (UTF16LEBOMEncoding.MatchesMark(bytes)) return UTF16LEBOM;
			if (UTF16BEBOMEncoding.MatchesMark(bytes)) return UTF16BEBOM;
			if (UTF32BEBOMEncoding.MatchesMark(bytes)) return UTF32BEBOM;
			return defaultEncoding;
		}

		/// <summary>
		/// An array no longer than bomSize gives an empty array.
		/// </summary>
		public static byte[] StripBOM(this byte[] bytes, int bomSize)
		{
			return bytes.Skip(bomSize).ToArray();
		}

		public static byte[] PrefixBOM(this byte[] bytes, byte[] bom)
		{
			var result = new byte[bom.Length + bytes.Length];
			Array.Copy(bom, 0, result, 0, bom.Length);
			Array.Copy(bytes, 0, result, bom.Length, bytes.Length);
			return result;
		}

		#endregion

		#region Lines

		/// <summary>
		/// The true path breaks on "\r\n", "\r" or "\n" and keeps a final empty line; the false
		/// path uses ToLinesLazy. "a\r\nb\n" gives "a", "b", "" or "a", "b".
		/// </summary>
		public static string[] ToLines(this string text, bool includeLastEmptyLine = true)
		{
			if (includeLastEmptyLine) return text.Split(s_newLineStrs, StringSplitOptions.None);
			return text.ToLinesLazy(includeLastEmptyLine).ToArray();
		}

		/// <summary>
		/// Breaks only on '\n'; '\r' is dropped unless includeCarriageReturn, so a lone '\r' never
		/// starts a line. With includeLastEmptyLine, "" yields one empty line and "a\n" yields "a"
		/// and "".
		/// </summary>
		public static IEnumerable<string> ToLinesLazy(this string str, bool includeLastEmptyLine = true, bool includeCarriageReturn = false)
		{
			var line = new StringBuilder();
			foreach (char c in str)
			{
				switch (c)
				{
					case '\n':
						yield return line.ToString();
						line = new StringBuilder();
						continue;
					case '\r':
						if (includeCarriageReturn) line.Append(c);
						continue;
					default:
						line.Append(c);
						break;
				}
			}

			var last = line.ToString();
			if (includeLastEmptyLine)
				yield return last;
			else
			{
				if (!string.IsNullOrEmpty(last))
					yield return last;
			}
		}

		/// <summary>
		/// Matches the default ToLinesLazy count: "" has 1 line, "a\nb\n" has 3.
		/// </summary>
		public static int CountLines(this string str)
		{
			int lines = 1;

			foreach (char c in str)
			{
				if (c == '\n') ++lines;
			}
			return lines;
		}

		/// <summary>
		/// "a\n\r\n" becomes "a", while "a\n\n" becomes "a\n".
		/// </summary>
		public static string TrimEndNewLine(this string text)
		{
			foreach (var trim in s_trimEndStrs)
			{
				if (text.EndsWith(trim))
					text = text.Substring(0, text.Length - trim.Length);
			}
			return text;
		}

		public static string FirstLine(this string text) => text.Split(s_newLineStrs, StringSplitOptions.None).First();

		/// <summary>
		/// Resumes after each match, so matches never overlap: "aaaa" with "aa" gives 0 and 2. An
		/// empty value would match at the same index forever, hence the early exit.
		/// </summary>
		public static IEnumerable<int> IndicesOf(this string text, string value, bool matchCase = true)
		{
			if (string.IsNullOrEmpty(value)) yield break;

			var compare = matchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
			var index = 0;
			while (true)
			{
				index = text.IndexOf(value, index, compare);
				if (index == -1)
					yield break;

				yield return index;

				index += value.Length;
			}
		}

		/// <summary>
		/// An empty value gives -1 rather than String.IndexOf's 0. Only calls passing the bool bind
		/// here.
		/// </summary>
		public static int IndexOf(this string text, string value, bool matchCase = true)
		{
			if (string.IsNullOrEmpty(value)) return -1;
			var compare = matchCase ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
			return text.IndexOf(value, compare);
		}

		public static bool ContainsIgnoreCase(this string haystack, string needle) =>
			haystack.IndexOf(needle, StringComparison.OrdinalIgnoreCase) >= 0;

		/// <summary>
		/// Decided by the first '\n' only; no line break, or one at index 0, gives "\n".
		/// </summary>
		public static string GetLineEnding(this string text)
		{
			var newline = text.IndexOf('\n');
			if (newline > 0 && text[newline - 1] == '\r')
				return "\r\n";
			return "\n";
		}

		public static string GetIndentation(this string text) => text.ToLinesLazy().GetIndentation();

		/// <summary>
		/// Returns the leading run of the first line starting with a space or tab, counting only
		/// that character: "\t  x" gives "\t". Empty lines, other lines and lines made only of that
		/// character are passed over; no match gives an empty string.
		/// </summary>
		public static string GetIndentation(this IEnumerable<string> lines)
		{
			foreach (var line in lines)
			{
				if (line.Length < 1) continue;

				var first = line[0];
				foreach (var indent in new[] { ' ', '\t' })
				{
					if (first != indent) continue;
					var builder = new StringBuilder();
					builder.Append(indent);
					for (int i = 1; i < line.Length; i++)
					{
						if (line[i] == indent)
							builder.Append(indent);
						else
							return builder.ToString();
					}
				}
			}

			return string.Empty;
		}

		public static TextRange GetIndentedRange(this IEnumerable<string> lines, string indent)
		{
			var found = false;
			var left = 0;
			var right = 0;
			var line = 1;
			foreach (var text in lines)
			{
				if (text.StartsWith(indent))
				{
					if (!found)
					{
						found = true;
						left = line;
					}
				}
				else
				if (found && !string.IsNullOrWhiteSpace(text))
				{
					right = line - 1;
					break;
				}

				line++;
			}

			left = left == 0 ? 1 : left;
			right = right == 0 ? line - 1 : right;
			return new TextRange(left, 1, right, 1);
		}

		public static IEnumerable<string> GetImportedNamespaces(this string text)
		{
			foreach (Match match in s_namespaceFinder.Matches(text))
			{
				if (match.Success)
				{
					yield return match.Groups["namespace"].Value;
				}
			}
		}

		public static TextPosition GetDirectiveInsertCandidatePosition(this ICode code, int maxlines = 32) => code.Text.GetPackageSpecInsertCandidatePosition(maxlines);

		public static TextPosition GetPackageSpecInsertCandidatePosition(this string text, int maxlines = 32)
		{
			// #! can only come first
			if (string.IsNullOrWhiteSpace(text)) return TextPosition.Start;
			var lineno = TextPosition.Start.LineNumber;
			foreach (var line in text.ToLinesLazy())
			{
				if (lineno >= maxlines)
				{
					lineno++;
					break;
				}
				if (!s_directiveFinder.IsMatch(line))
					break;

				lineno++;
			}

			return new TextPosition(lineno);
		}

		#endregion

		#region Text

		/// <summary>
		/// When position is at or past the end, inserts at the end one line ending per missing
		/// line, then spaces up to the column: for "ab" and [3:5], two line endings and four
		/// spaces. Otherwise an empty insertion.
		/// </summary>
		public static TextPatch GetPatchToPosition(this string text, TextPosition position)
		{
			var end = text.GetEndPosition();
			if (position >= end)
			{
				var column = position.LineNumber == end.LineNumber
					? position.ColumnNumber - end.ColumnNumber
					: position.ColumnNumber - 1;
				var before = string.Concat(Enumerable.Repeat(text.GetLineEnding(), position.LineNumber - end.LineNumber));
				var indent = new string(' ', column);
				return TextPatch.Insert(end, before + indent);
			}

			return TextPatch.Insert(position, string.Empty);
		}

		/// <summary>
		/// On "hello world", range [1:7]-[1:12] with "there" gives "hello there". An unresolvable
		/// range returns false and null.
		/// </summary>
		public static bool TryPatch(this string text, TextPatch patch, out string patched)
		{
			if (text.TryGetIndexRange(patch.Range, out int i0, out int i1))
			{
				var len = i1 - i0;
				// An empty text over more than one character is a plain removal; an empty span
				// only inserts.
				if (string.IsNullOrEmpty(patch.Text) && len > 1)
				{
					text = text.Remove(i0, len);
				}
				else if (len > 0)
				{
					len = i0 + len > text.Length ? text.Length - i0 : len;
					text = text.Remove(i0, len);
					text = text.Insert(i0, patch.Text);
				}
				else
				{
					text = text.Insert(i0, patch.Text);
				}
				patched = text;
				return true;
			}
			patched = null;
			return false;
		}

		/// <summary>
		/// Each '\n' starts the next line at column 1. For "ab\ncd", index 2 is [1:3] and 3 is
		/// [2:1]; index text.Length is the position after the last character.
		/// </summary>
		public static bool TryGetPosition(this string text, int index, out TextPosition position)
		{
			if (index < 0)
			{
				position = null;
				return false;
			}

			int lineno = TextPosition.Start.LineNumber;
			int columnno = TextPosition.Start.ColumnNumber;

			for (int i = 0; i < text.Length; i++)
			{
				if (i == index)
				{
					position = new TextPosition(lineno, columnno);
					return true;
				}

				if (text[i] == '\n')
				{
					lineno++;
					columnno = 1;
				}
				else
				{
					columnno++;
				}
			}

			// allow to point to end
			if (index == text.Length)
			{
				position = new TextPosition(lineno, columnno);
				return true;
			}

			position = null;
			return false;
		}

		public static TextPosition GetLastPosition(this string text)
		{
			int index = text.Length > 0 ? text.Length - 1 : 0;
			text.TryGetPosition(index, out TextPosition outpos);
			return outpos;
		}

		/// <summary>
		/// "ab" gives [1:3], "ab\n" gives [2:1].
		/// </summary>
		public static TextPosition GetEndPosition(this string text)
		{
			int index = text.Length > 0 ? text.Length : 0;
			text.TryGetPosition(index, out TextPosition outpos);
			return outpos;
		}

		/// <summary>
		/// Only existing characters resolve: the end position, like [1:3] in "ab", gives false with
		/// -1.
		/// </summary>
		public static bool TryGetIndex(this string text, TextPosition position, out int index)
		{
			if (position.LineNumber <= 0 || position.ColumnNumber <= 0)
			{
				index = 0;
				return false;
			}

			int lineno = TextPosition.Start.LineNumber;
			int columnno = TextPosition.Start.ColumnNumber;

			for (int i = 0; i < text.Length; i++)
			{
				if (lineno == position.LineNumber && columnno == position.ColumnNumber)
				{
					index = i;
					return true;
				}

				if (text[i] == '\n')
				{
					lineno++;
					columnno = 1;
				}
				else
				{
					columnno++;
				}
			}

			index = -1;
			return false;
		}

		/// <summary>
		/// Sums line lengths plus one per '\n' to reach the start and end lines, then adds each
		/// column minus one; an end line before the start is raised to it. For "ab\ncd",
		/// [2:1]-[2:3] gives 3 and 5. Indices past text.Length fail.
		/// </summary>
		public static bool TryGetIndexRange(this string text, TextRange range, out int startIndex, out int endIndex)
		{
			if (range.Start.LineNumber <= 0 || range.Start.ColumnNumber <= 0 ||
				range.End.LineNumber <= 0 || range.End.ColumnNumber <= 0)
			{
				startIndex = 0;
				endIndex = 0;
				return false;
			}

			var startline = range.Start.LineNumber;
			var endline = range.End.LineNumber < startline ? startline : range.End.LineNumber;

			int start = 0;
			int end = 0;
			int lineNum = 1;

			// find line range
			foreach (var line in text.ToLinesLazy(includeCarriageReturn: true))
			{
				var linelen = line.Length + 1; // include \n

				if (lineNum < startline)
				{
					start += linelen;
					end = start;
				}
				else if (lineNum >= endline)
				{
					break;
				}
				else
				{
					end += linelen;
				}

				lineNum++;
			}

			// find line range characters columns
			start += range.Start.ColumnNumber - 1;
			end += range.End.ColumnNumber - 1;

			// check for preallocated indicies
			var startExcess = start - text.Length;
			var endExcess = end - text.Length;
			if (startExcess > 0 || endExcess > 0)
			{
				startIndex = 0;
				endIndex = 0;
				return false;
			}

			startIndex = startExcess == 0 ? text.Length : start;
			endIndex = endExcess == 0 ? text.Length : end;
			return true;
		}

		public static bool TryGetCharacter(this string text, int index, out char character)
		{
			character = '\0';
			if (index >= 0 && index < text.Length)
			{
				character = text[index];
				return true;
			}
			return false;
		}

		public static bool TryGetCharacter(this string text, TextPosition position, out char character)
		{
			if (text.TryGetIndex(position, out int index))
			{
				return text.TryGetCharacter(index, out character);
			}
			character = '\0';
			return false;
		}

		/// <summary>
		/// Returns the innermost '(' before index still unclosed; ')' with nothing open is ignored,
		/// and strings are not treated specially. "f(a, g(b), " at its end gives 1.
		/// </summary>
		public static bool TryGetLastOpenParenthesis(this string text, int index, out int parenthesisIndex)
		{
			if (index < 0)
			{
				parenthesisIndex = 0;
				return false;
			}

			parenthesisIndex = 0;

			int end = index >= 0 ? index : text.Length;
			if (end <= 0) return false;

			var stack = new Stack<int>();

			for (int i = 0; i < end; i++)
			{
				char t = text[i];
				if (t == '(')
				{
					stack.Push(i);
				}
				else if (t == ')' && stack.Count > 0)
				{
					stack.Pop();
				}
			}

			if (stack.Count == 0) return false;
			parenthesisIndex = stack.Peek();
			return true;
		}

		public static bool TryGetLastOpenParenthesis(this string text, TextPosition position, out int parenthesisIndex)
		{
			if (text.TryGetIndex(position, out int idx))
			{
				return text.TryGetLastOpenParenthesis(idx, out parenthesisIndex);
			}
			parenthesisIndex = 0;
			return false;
		}

		public static bool TryGetLine(this string text, int index, out string line)
		{
			if (text.TryGetPosition(index, out TextPosition position))
			{
				return text.TryGetLine(position, out line);
			}
			line = null;
			return false;
		}

		/// <summary>
		/// Lines come from ToLinesLazy, so without '\r'; text ending in '\n' has an empty last
		/// line.
		/// </summary>
		public static bool TryGetLine(this string text, TextPosition position, out string line)
		{
			if (position.LineNumber <= 0 || position.ColumnNumber <= 0)
			{
				line = null;
				return false;
			}

			int lineNum = 0;
			foreach (var l in text.ToLinesLazy())
			{
				if ((lineNum + 1) == position.LineNumber)
				{
					line = l;
					return true;
				}
				lineNum++;
			}

			line = null;
			return false;
		}

		/// <summary>
		/// Returns the last token before index: "x = math.sqrt" gives "math.sqrt", and "foo " gives
		/// "foo" despite the space.
		/// </summary>
		public static bool TryGetToken(this string text, int index, out string token)
		{
			token = null;
			if (index < 1 || index > text.Length) return false;
			var matches = s_tokens.Matches(text.Substring(0, index));
			if (matches.Count > 0)
			{
				token = matches[matches.Count - 1].Groups["token"].Value;
				return true;
			}
			return false;
		}

		public static bool TryGetToken(this string text, TextPosition position, out string token)
		{
			if (text.TryGetIndex(position, out int idx))
			{
				return text.TryGetToken(idx, out token);
			}
			token = null;
			return false;
		}

		#endregion

		#region RegularExpression

		/// <summary>
		/// Any exception, such as an invalid pattern, gives false and null.
		/// </summary>
		public static bool TryToRegex(this string text, out Regex regex)
		{
			regex = null;
			try
			{
				regex = new Regex(text, RegexOptions.Compiled);
				return true;
			}
			catch { }
			return false;
		}

		public static bool IsRegex(this string text) => TryToRegex(text, out _);

		/// <summary>
		/// An unknown group name yields an empty failed group, so it gives false like an empty
		/// capture.
		/// </summary>
		public static bool TryGetGroupValue(this Match m, string key, out string value)
		{
			var val = m.Groups[key].Value;
			if (string.IsNullOrEmpty(val))
			{
				value = null;
				return false;
			}
			value = val;
			return true;
		}

		#endregion

		/// <summary>
		/// Edit distance by dynamic programming: d[i,j] is the fewest inserts, deletes or
		/// substitutions turning s's first i characters into t's first j. "kitten" to "sitting"
		/// gives 3.
		/// </summary>
		public static int LevenshteinDistance(this string s, string t)
		{
			if (s == null)
				throw new ArgumentNullException(nameof(s));
			if (t == null)
				throw new ArgumentNullException(nameof(t));

			var n = s.Length;
			var m = t.Length;

			if (n == 0) return m;
			if (m == 0) return n;

			int[,] d = new int[n + 1, m + 1];

			for (int i = 0; i <= n; d[i, 0] = i++) { }
			for (int j = 0; j <= m; d[0, j] = j++) { }

			for (int i = 1; i <= n; i++)
			{
				for (int j = 1; j <= m; j++)
				{
					var cost = (t[j - 1] == s[i - 1]) ? 0 : 1;
					d[i, j] = Math.Min(
							Math.Min(d[i - 1, j] + 1, d[i, j - 1] + 1),
							d[i - 1, j - 1] + cost);
				}
			}
			return d[n, m];
		}
	}
}
