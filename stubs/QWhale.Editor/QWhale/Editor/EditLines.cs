// Stands in for the editor's line collection (SyntaxEdit.Lines, SyntaxEdit.Source.Lines): the text as lines, each with a read-only flag.
using System.Collections.Generic;

namespace QWhale.Editor
{
    /// <summary>
    /// Lines and their read-only flags sit in parallel lists; Text joins with CRLF and splits on
    /// CRLF or LF, with empty text giving no lines.
    /// </summary>
    public class EditLines
    {
        private readonly List<string> lines = new List<string>();
        private readonly List<bool> readOnly = new List<bool>();

        public int Count { get { return lines.Count; } }
        public string this[int index]
        {
            get { return lines[index]; }
            set { lines[index] = value; }
        }
        public bool UseSpaces { get; set; }
        public int[] TabStops { get; set; }

        public int Add(string line)
        {
            lines.Add(line ?? string.Empty);
            readOnly.Add(false);
            return lines.Count - 1;
        }

        public void Clear()
        {
            lines.Clear();
            readOnly.Clear();
        }

        internal bool IsReadOnly(int index) { return readOnly[index]; }
        internal void SetReadOnly(int index, bool value) { readOnly[index] = value; }

        public string Text
        {
            get { return string.Join("\r\n", lines); }
            set
            {
                Clear();
                if (string.IsNullOrEmpty(value)) return;
                foreach (string line in value.Replace("\r\n", "\n").Split('\n'))
                    Add(line);
            }
        }
    }
}
