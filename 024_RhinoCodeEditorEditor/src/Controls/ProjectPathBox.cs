using System;
using System.IO;
using Eto.Forms;
using Rhino.Runtime.Code.Projects;
using RhinoCodeEditor.Controls;

namespace RhinoCodeEditor.Editor.Controls;

/// <summary>
/// Shows and edits the build path of a project: a path relative to the project's file, or a
/// full one.
/// </summary>
internal sealed class ProjectPathBox : FlatTextBox
{
  readonly IProject m_project;

  public ProjectPathBox(RCE rce, IProject project)
  {
    m_project = project;
    UpdateProject();
    TextChanged += (s, e) =>
    {
      if (Uri.TryCreate(Text, UriKind.RelativeOrAbsolute, out var path))
        m_project.Settings.BuildPath = path;
    };
  }

  public Uri Path
  {
    get => m_project.Settings.BuildPath;
    set
    {
      m_project.Settings.BuildPath = value;
      UpdateProject();
    }
  }

  /// <summary>
  /// Shows the project's build path.
  /// </summary>
  public void UpdateProject()
  {
    var path = m_project.Settings.BuildPath;
    var text = path.IsAbsoluteUri && path.IsFile ? path.LocalPath : path.OriginalString;
    if (Text != text)
      Text = text;
  }

  /// <summary>
  /// The build folder on disk: a relative path is taken from the project's folder.
  /// </summary>
  string GetFullPath()
  {
    var path = m_project.Settings.BuildPath;
    if (path.IsAbsoluteUri)
      return path.LocalPath;
    var projectUri = m_project.Storage?.Uri;
    var folder = projectUri is not null && projectUri.IsFile ? System.IO.Path.GetDirectoryName(projectUri.LocalPath) : Directory.GetCurrentDirectory();
    return System.IO.Path.GetFullPath(System.IO.Path.Combine(folder, Uri.UnescapeDataString(path.OriginalString)));
  }

  /// <summary>
  /// Opens the build folder in the file browser.
  /// </summary>
  public void OpenPath() => RCE.OpenUrl(new Uri(GetFullPath()).AbsoluteUri);
}
