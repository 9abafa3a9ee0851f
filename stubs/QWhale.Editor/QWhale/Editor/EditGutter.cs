// Stands in for the editor's gutter settings (SyntaxEdit.Gutter).
using System.Drawing;

namespace QWhale.Editor
{
    public class EditGutter
    {
        public Color LineNumbersForeColor { get; set; }
        public int LineNumbersLeftIndent { get; set; }
        public GutterOptions Options { get; set; }
        public bool Visible { get; set; } = true;
    }
}
