// Stand-in for the attribute that marks managed callbacks handed to native code.
using System;

namespace Rhino.Runtime
{
  [AttributeUsage(AttributeTargets.Method)]
  public sealed class MonoPInvokeCallbackAttribute : Attribute
  {
    public MonoPInvokeCallbackAttribute(Type t) { DelegateType = t; }
    public Type DelegateType { get; }
  }
}
