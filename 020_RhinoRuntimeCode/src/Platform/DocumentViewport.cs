/*
 * Abstract base for a host viewport that exposes only its title.
 */
namespace Rhino.Runtime.Code.Platform {
  public abstract class DocumentViewport : IDocumentViewport {
    public abstract string Title { get; }
  }
}
