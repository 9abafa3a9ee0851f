/*
 * Declares an enum with two node kinds, Offset and Cross.
 */
namespace CurveComponents.Offset
{
    public enum NodeType
    {
        Offset,
        Cross
    }
}
