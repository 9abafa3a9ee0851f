// Stands in for QWhale.Syntax.ILexer, what the editor takes as its Lexer.
namespace QWhale.Syntax
{
    public interface ILexer
    {
        string XmlScheme { get; set; }
    }
}
