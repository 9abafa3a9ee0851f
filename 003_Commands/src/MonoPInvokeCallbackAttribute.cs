using System;

namespace Commands
{
  /// <summary>
  /// Marks a static method handed to native code as a callback, naming the delegate type it is
  /// passed as (ahead-of-time compiled runtimes look for the attribute by name).
  /// </summary>
  [AttributeUsage(AttributeTargets.Method)]
  sealed class MonoPInvokeCallbackAttribute : Attribute
  {
    public MonoPInvokeCallbackAttribute(Type t) { DelegateType = t; }
    public Type DelegateType { get; }
  }
}
