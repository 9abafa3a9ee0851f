using Eto.Forms;
using Rhino.Runtime.Code.Projects;

namespace RhinoCodeEditor.Editor.Controls;

/// <summary>
/// A table of controls that show and edit one project of the editor.
/// </summary>
internal abstract class ProjectContainer : TableLayout
{
  protected readonly RCE m_rce;
  protected readonly IProject m_project;

  protected ProjectContainer(RCE rce, IProject project)
  {
    m_rce = rce;
    m_project = project;
  }
}
