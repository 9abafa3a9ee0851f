// Stands in for QWhale.Syntax.ISyntaxTree, the syntax tree a parser builds.
namespace QWhale.Syntax
{
    public interface ISyntaxTree
    {
    }
}
