/*
 * Signals that no language could be determined for a code.
 */
namespace Rhino.Runtime.Code;

public class CodeLanguageNotFoundException : CodeException
{
    public CodeLanguageNotFoundException(ICode code) : base($"Can not determine language for {code}")
    {
    }
}
