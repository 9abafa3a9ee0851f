/*
 * Transformer groups, with explicit values from 0 to 2.
 */
namespace Rhino.Runtime.Code.Text
{
    public enum CodeTextTransformerGroup
    {
        Source = 0,
        Trace = 1,
        Build = 2
    }
}
