// Stands in for the editor's hypertext settings (SyntaxEdit.HyperText).
namespace QWhale.Editor
{
    public class EditHyperText
    {
        public bool HighlightHyperText { get; set; }
        public bool ShowHints { get; set; }
    }
}
