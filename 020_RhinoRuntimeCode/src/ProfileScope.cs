using System;
using Rhino.Runtime.Code.Execution.Profiling;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// A profile session of a code, made in a using block; with invoke it starts at once.
  /// Disposing the scope ends the session.
  /// </summary>
  public class ProfileScope : IDisposable
  {
    public ProfileScope(Code code, string name, bool invoke = false)
      : this(code, new ProfileContext(name), invoke) { }

    public ProfileScope(Code code, ProfileContext context, bool invoke = false)
    {
      Code = code ?? throw new ArgumentNullException(nameof(code));
      Context = context ?? throw new ArgumentNullException(nameof(context));
      if (invoke)
        Invoke();
    }

    public Code Code { get; }
    public ProfileContext Context { get; }

    public void Invoke() => Code.Profile(Context);

    public void Dispose() => Code.EndProfile(Context);
  }
}
