// Stands in for QWhale.Syntax.Parsers.VbParser, the VB.NET parser (a plain parser component).
namespace QWhale.Syntax.Parsers
{
    public class VbParser : Parser
    {
    }
}
