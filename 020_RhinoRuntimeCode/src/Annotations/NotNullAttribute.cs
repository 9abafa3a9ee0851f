using System;

namespace Rhino.Runtime.Code.Annotations
{
  /// <summary>
  /// Marks a parameter, property or return value that is never null.
  /// </summary>
  [AttributeUsage(AttributeTargets.Parameter | AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.ReturnValue | AttributeTargets.Method)]
  public sealed class NotNullAttribute : Attribute
  {
  }
}
