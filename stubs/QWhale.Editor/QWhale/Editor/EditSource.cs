// Stands in for the editor's text source (SyntaxEdit.Source).
namespace QWhale.Editor
{
    public class EditSource
    {
        internal EditSource(EditLines lines) { Lines = lines; }
        public EditLines Lines { get; private set; }
    }
}
