// Stands in for the editor's white-space display settings (SyntaxEdit.WhiteSpace).
namespace QWhale.Editor
{
    public class EditWhiteSpace
    {
        public char EofSymbol { get; set; }
        public char TabSymbol { get; set; }
    }
}
