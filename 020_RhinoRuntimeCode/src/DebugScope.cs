using System;
using Rhino.Runtime.Code.Execution.Debugging;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// A debug session of a code, made in a using block; with invoke it starts at once. Disposing
  /// the scope ends the session.
  /// </summary>
  public class DebugScope : IDisposable
  {
    public DebugScope(Code code, string name, bool invoke = false)
      : this(code, new DebugContext(name), invoke) { }

    public DebugScope(Code code, DebugContext context, bool invoke = false)
    {
      Code = code ?? throw new ArgumentNullException(nameof(code));
      Context = context ?? throw new ArgumentNullException(nameof(context));
      if (invoke)
        Invoke();
    }

    public Code Code { get; }
    public DebugContext Context { get; }

    public void Invoke() => Code.Debug(Context);

    public void Dispose() => Code.EndDebug(Context);
  }
}
