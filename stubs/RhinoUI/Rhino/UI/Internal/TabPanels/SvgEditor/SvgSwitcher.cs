// Stand-in for the host's switch between icon (SVG) editors: the features in use, and the editor itself, here a dialog
// holding the SVG text.
using Eto.Forms;
using Rhino.Commands;

namespace Rhino.UI.Internal.TabPanels.SvgEditor
{
  public static class SvgSwitcher
  {
    /// <summary>The editor features in use.</summary>
    public static SvgEditorFeatures Debug { get; private set; } = SvgEditorFeatures.Stable;

    public static void SetSvgEditor(SvgEditorFeatures features) { Debug = features; }

    /// <summary>The options the editor was last opened with.</summary>
    public static SvgViewOptions LastOptions { get; private set; }

    /// <summary>Edits the SVG text; true and the edited text on OK.</summary>
    public static bool OpenSvgEditor(Window owner, string svg, out string edited, SvgViewOptions options = null)
    {
      LastOptions = options;
      var text = new TextArea { Text = svg ?? string.Empty, ReadOnly = options != null && options.Mode != SvgModes.Edit };
      using (var dialog = new Rhino.UI.Forms.CommandDialog { Title = "Icon Editor", Content = text })
      {
        var ok = dialog.ShowModal(owner ?? RhinoEtoApp.MainWindow) == Result.Success;
        edited = ok ? text.Text : null;
        return ok;
      }
    }
  }
}
