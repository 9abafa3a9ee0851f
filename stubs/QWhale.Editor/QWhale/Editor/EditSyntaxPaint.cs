// Stands in for the editor's painting settings (SyntaxEdit.SyntaxPaint).
using System.Drawing;

namespace QWhale.Editor
{
    public class EditSyntaxPaint
    {
        public Color ReadonlyBackColor { get; set; }
        public bool SyntaxErrorsHints { get; set; }
    }
}
