/*
 * Lays out one table row for editing a project's build path: a label, a path box that takes the
 * spare width, and Browse and Open buttons. Browse asks the local storage site for a path and
 * writes the chosen Uri into the path box; Open delegates to the path box. UpdateProject forwards
 * to the path box's own UpdateProject.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Storage;
using Rhino.UI;
using RhinoCodeEditor.Themes;

namespace RhinoCodeEditor.Editor.Controls;

internal sealed class ProjectBuildPathBox : ProjectContainer
{
  readonly Button _pathSelectButton;
  readonly Button _pathOpenButton;

  public ProjectPathBox BuildPath { get; }

  #region Initialization

  public ProjectBuildPathBox(RCE rce, IProject project) : base(rce, project)
  {
    _pathSelectButton = new Button
    {
      Text = Localization.LocalizeString("Browse", 641),
      Style = "dialogs.button"
    };

    _pathOpenButton = new Button
    {
      Text = Localization.LocalizeString("Open", 449),
      Style = "dialogs.button"
    };

    Style = "dialogs.tableContent";
    // Uses the m_project field from the ProjectContainer base, passing the same editor.
    BuildPath = new ProjectPathBox(rce, m_project);

    Rows.Add(new TableRow(
        new TableCell(new Panel
        {
          MinimumSize = new Size(50, 0),
          Content = new Label
          {
            Text = Localization.LocalizeString("Build Path", 450),
            Style = "dialogs.leftLabel"
          }
        }),
        new TableCell { ScaleWidth = true, Control = BuildPath },
        _pathSelectButton,
        _pathOpenButton
    ));

    // Handlers are attached after the row is built.
    _pathSelectButton.Click += OnSelectPath;
    _pathOpenButton.Click += OnOpenPath;
  }

  #endregion Initialization

  #region Methods

  public void UpdateProject() => BuildPath.UpdateProject();

  #endregion Methods

  #region Events

  private void OnSelectPath(object sender, EventArgs e)
  {
    // When no local storage site is found, Browse does nothing.
    if (RhinoCode.StorageSites.LocalSite<Control>() is IStorageSite site)
    {
      // The storage context is disposed when the handler returns.
      using var context = site.Open(this, ThemeRegistry.StorageSiteTheme);
      // A null result fails the pattern and leaves the current path untouched.
      if (context.GetPath(Localization.LocalizeString("Select Build Path", 451)) is Uri path)
        BuildPath.Path = path;
    }
  }

  private void OnOpenPath(object sender, EventArgs e) => BuildPath.OpenPath();

  #endregion Events
}
