// Stands in for QWhale.Syntax.SyntaxOptions, the parser option flags.
namespace QWhale.Syntax
{
    [System.Flags]
    public enum SyntaxOptions
    {
        None = 0
    }
}
