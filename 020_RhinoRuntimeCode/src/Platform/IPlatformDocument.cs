/*
 * Host document; the state from TryBeginContext is passed back to TryEndContext for the same
 * context id.
 */
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Platform;

public interface IPlatformDocument
{
    string Title { get; }

    string Location { get; }

    IDocumentViewport ActiveViewport { get; }

    bool TryBeginContext(ContextIdentity id, out PlatformDocumentState docState);

    bool TryEndContext(ContextIdentity id, PlatformDocumentState docState);
}
