/*
 * Handler signature for notifications that pass a project resource together with the kind of
 * change made.
 */
namespace Rhino.Runtime.Code.Platform
{
  public delegate void ProjectResourcesChangedHandler(ProjectResource resource, ResourceSetEventArgs args);
}
