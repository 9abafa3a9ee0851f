// Stands in for QWhale.Syntax.SyntaxTree: an empty tree (the stand-in parses nothing).
namespace QWhale.Syntax
{
    public class SyntaxTree : ISyntaxTree
    {
    }
}
