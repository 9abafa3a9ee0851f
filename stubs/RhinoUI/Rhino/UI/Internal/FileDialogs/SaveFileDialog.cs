// Stand-in for the host's own file-save dialog (the host's Rhino.UI.SaveFileDialog), shown through Eto (a headless
// platform answers it). It stands apart from Rhino.UI so the many files importing both Rhino.UI and Eto.Forms keep
// Eto's SaveFileDialog; its caller names it by an alias.
namespace Rhino.UI.Internal.FileDialogs
{
  public class SaveFileDialog
  {
    /// <summary>Filters as "Name (*.ext)|*.ext|..." pairs.</summary>
    public string Filter { get; set; }
    public string FileName { get; set; }
    public string InitialDirectory { get; set; }
    public string Title { get; set; }
    /// <summary>The extension (without the dot) given to a picked name that has none.</summary>
    public string DefaultExt { get; set; }
    public bool ShowSaveDialog()
    {
      var dialog = new Eto.Forms.SaveFileDialog { Title = Title, FileName = FileName };
      if (!string.IsNullOrEmpty(InitialDirectory))
        dialog.Directory = new System.Uri(System.IO.Path.GetFullPath(InitialDirectory));
      var parts = (Filter ?? string.Empty).Split('|');
      for (int i = 0; i + 1 < parts.Length; i += 2)
        dialog.Filters.Add(new Eto.Forms.FileFilter(parts[i], parts[i + 1].Split(';')));
      if (dialog.ShowDialog((Eto.Forms.Control)null) != Eto.Forms.DialogResult.Ok) return false;
      FileName = dialog.FileName;
      if (!string.IsNullOrEmpty(DefaultExt) && !string.IsNullOrEmpty(FileName) && string.IsNullOrEmpty(System.IO.Path.GetExtension(FileName)))
        FileName += "." + DefaultExt;
      return true;
    }
  }
}
