// Stands in for the editor's scrolling settings (SyntaxEdit.Scrolling): updates are counted; the plain control scrolls nothing.
namespace QWhale.Editor
{
    public class EditScrolling
    {
        public int UpdateCount { get; private set; }
        public ScrollingOptions Options { get; set; }
        public System.Windows.Forms.RichTextBoxScrollBars ScrollBars { get; set; }
        public void BeginUpdate() { UpdateCount++; }
        public void EndUpdate() { if (UpdateCount > 0) UpdateCount--; }
    }
}
