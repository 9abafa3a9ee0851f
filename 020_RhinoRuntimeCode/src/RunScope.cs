using System;
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// A run of a code in a context, made in a using block; with invoke it runs at once.
  /// </summary>
  public class RunScope : IDisposable
  {
    public RunScope(Code code, RunContext context, bool invoke = false)
    {
      Code = code ?? throw new ArgumentNullException(nameof(code));
      Context = context ?? throw new ArgumentNullException(nameof(context));
      if (invoke)
        Invoke();
    }

    public Code Code { get; }
    public RunContext Context { get; }

    public void Invoke() => Code.Run(Context);

    public void Dispose() { }
  }
}
