/*
 * State handed out when a document begins a context; TryEndContext passes this same object back to
 * its document to end that context.
 */
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Platform {
  public class PlatformDocumentState {
    public IPlatformDocument Document { get; protected set; }
    public object Handle { get; protected set; }
    protected PlatformDocumentState() { }
    public PlatformDocumentState(IPlatformDocument doc, object stateHandle) {
      Document = doc;
      Handle = stateHandle;
    }

    public bool TryEndContext(ContextIdentity id) {
      return Document.TryEndContext(id, this);
    }
  }
}
