/*
 * Minimal view of a document viewport that exposes only its title.
 */
namespace Rhino.Runtime.Code.Platform;

public interface IDocumentViewport
{
    string Title { get; }
}
