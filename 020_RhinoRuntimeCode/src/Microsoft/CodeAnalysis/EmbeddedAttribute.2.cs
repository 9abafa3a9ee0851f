/*
 * Declares an empty internal marker attribute, itself marked Embedded and excluded from coverage.
 */
namespace Microsoft.CodeAnalysis
{
  [System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
  [Microsoft.CodeAnalysis.Embedded]
  internal sealed class EmbeddedAttribute : System.Attribute
  {
  }
}
