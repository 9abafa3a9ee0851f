/*
 * Declares an empty, sealed, internal attribute class named EmbeddedAttribute in the
 * Microsoft.CodeAnalysis namespace.
 */
using System;

namespace Microsoft.CodeAnalysis
{
  internal sealed class EmbeddedAttribute : global::System.Attribute
  {
  }
}
