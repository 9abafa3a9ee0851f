// Stands in for QWhale.Syntax.Parsers.CsParser, the C# parser (a plain parser component).
namespace QWhale.Syntax.Parsers
{
    public class CsParser : Parser
    {
    }
}
