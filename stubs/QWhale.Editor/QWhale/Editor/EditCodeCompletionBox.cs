// Stands in for the editor's code completion list (SyntaxEdit.CodeCompletionBox); it is never shown.
namespace QWhale.Editor
{
    public class EditCodeCompletionBox
    {
        public bool ShowTabs { get; set; }
    }
}
