/*
 * Abstract base for a host document: its title, location, active viewport, and the begin and end
 * of an execution context around a returned state.
 */
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Platform {
  public abstract class PlatformDocument : IPlatformDocument {
    public abstract string Title { get; }
    public abstract string Location { get; }
    public abstract IDocumentViewport ActiveViewport { get; }
    public abstract bool TryBeginContext(ContextIdentity id, out PlatformDocumentState docState);
    public abstract bool TryEndContext(ContextIdentity id, PlatformDocumentState docState);
  }
}
