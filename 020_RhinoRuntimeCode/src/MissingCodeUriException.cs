/*
 * Signals that a code was expected to carry a URI but has none.
 */
namespace Rhino.Runtime.Code;

public class MissingCodeUriException : CodeException
{
    public MissingCodeUriException() : base("Code does not have uri")
    {
    }
}
