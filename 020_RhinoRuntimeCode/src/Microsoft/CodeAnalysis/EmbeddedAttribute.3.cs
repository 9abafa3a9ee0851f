/*
 * Declares an internal, sealed marker attribute that holds no data.
 */
namespace Microsoft.CodeAnalysis
{
    /// <summary>
    /// Having no members, it can convey only that it is present.
    /// </summary>
    internal sealed class EmbeddedAttribute : System.Attribute { }
}
