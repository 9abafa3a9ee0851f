/*
 * Handler signature for change events raised by ProjectLibraries with their arguments.
 */
namespace Rhino.Runtime.Code.Projects;

public delegate void ProjectLibrariesChangedEventHandler(ProjectLibraries libraries, ProjectLibrariesChangedEventArgs args);
