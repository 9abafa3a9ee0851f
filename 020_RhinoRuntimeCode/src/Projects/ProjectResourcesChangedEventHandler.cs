/*
 * Handler signature for change events raised by ProjectResources with their arguments.
 */
namespace Rhino.Runtime.Code.Projects;

public delegate void ProjectResourcesChangedEventHandler(ProjectResources resources, ProjectResourcesChangedEventArgs args);
