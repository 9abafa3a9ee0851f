// Stands in for the editor's selection (SyntaxEdit.Selection); formatting leaves the text as it is.
namespace QWhale.Editor
{
    public class EditSelection
    {
        public SelectionOptions Options { get; set; }

        public void SmartFormatDocument()
        {
        }
    }
}
