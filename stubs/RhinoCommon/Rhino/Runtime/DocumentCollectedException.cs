// Stand-in for the host's exception thrown when a document component is used after its document is gone.
using System;

namespace Rhino.Runtime
{
  public class DocumentCollectedException : Exception
  {
    public DocumentCollectedException() : base("This object cannot be accessed because the parent document has been collected.") { }
    public DocumentCollectedException(string message) : base(message) { }
  }
}
