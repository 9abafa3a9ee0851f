// Stands in for the editor's outlining settings (SyntaxEdit.Outlining); the stand-in folds nothing, so collapsing and expanding change nothing shown.
namespace QWhale.Editor
{
    public class EditOutlining
    {
        public bool AllowOutlining { get; set; }

        public void FullCollapse()
        {
        }

        public void EnsureExpanded(int line)
        {
        }
    }
}
