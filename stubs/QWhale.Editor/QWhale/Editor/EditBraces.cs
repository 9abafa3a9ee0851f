// Stands in for the editor's brace matching settings (SyntaxEdit.Braces).
using System.Drawing;

namespace QWhale.Editor
{
    public class EditBraces
    {
        public Color BackColor { get; set; }
        public TextSource.BracesOptions BracesOptions { get; set; }
    }
}
