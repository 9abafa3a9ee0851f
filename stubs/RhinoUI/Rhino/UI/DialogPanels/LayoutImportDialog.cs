// Stand-in for the host's layout import dialog: it asks for a model file and imports the file's layouts into the
// document (the host's dialog lists them to pick from; this one takes them all).
using Eto.Forms;

namespace Rhino.UI.DialogPanels
{
  public class LayoutImportDialog
  {
    public LayoutImportDialog(RhinoDoc doc)
    {
      using (var dialog = new Eto.Forms.OpenFileDialog { MultiSelect = false, Title = "Import layouts from file" })
      {
        dialog.Filters.Add(new FileFilter("Model files (*.3dm)", ".3dm"));
        if (doc == null || dialog.ShowDialog((Control)null) != DialogResult.Ok) return;
        var views = FileIO.File3dm.ReadPageViews(dialog.FileName);
        if (views == null) return;
        foreach (var view in views)
          if (doc.Views.ImportPageView(dialog.FileName, view.Viewport.Id, view.Name)) ImportedCount++;
      }
    }
    /// <summary>The number of layouts imported.</summary>
    public int ImportedCount { get; }
  }
}
