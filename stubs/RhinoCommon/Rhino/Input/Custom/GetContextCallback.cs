// Stand-in for the host's get-context callbacks: a callback that supplies point picks in named get contexts. It keeps the contexts it is enabled for; the stand-in host runs no picks in a named context, so it is not called.
using System.Collections.Generic;

namespace Rhino.Input.Custom
{
  public abstract class GetContextCallback
  {
    readonly HashSet<string> m_contexts = new HashSet<string>();

    /// <summary>The contexts the callback is enabled for.</summary>
    public IEnumerable<string> Contexts => m_contexts;

    public virtual void BeforeGetPoint(GetPoint gp, bool onMouseUp, bool get2DPoint, GetContextArgs args) { }

    public void EnableForContext(string context) { m_contexts.Add(context); }

    public void DisableForAllContexts() { m_contexts.Clear(); }
  }
}
