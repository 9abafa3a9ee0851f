// Stand-in for the host's file-open dialog, shown through Eto (a headless platform answers it).
namespace Rhino.UI
{
  public class OpenFileDialog
  {
    /// <summary>Filters as "Name (*.ext)|*.ext|..." pairs.</summary>
    public string Filter { get; set; }
    public string DefaultExt { get; set; }
    public string FileName { get; set; }
    public string Title { get; set; }
    /// <summary>The folder the dialog starts in.</summary>
    public string InitialDirectory { get; set; }
    /// <summary>True to let more than one file be picked (FileNames).</summary>
    public bool MultiSelect { get; set; }
    /// <summary>The picked files.</summary>
    public string[] FileNames { get; private set; } = new string[0];
    public bool ShowOpenDialog()
    {
      var dialog = new Eto.Forms.OpenFileDialog { Title = Title, FileName = FileName, MultiSelect = MultiSelect };
      if (!string.IsNullOrEmpty(InitialDirectory))
        dialog.Directory = new System.Uri(System.IO.Path.GetFullPath(InitialDirectory));
      var parts = (Filter ?? string.Empty).Split('|');
      for (int i = 0; i + 1 < parts.Length; i += 2)
        dialog.Filters.Add(new Eto.Forms.FileFilter(parts[i], parts[i + 1].Split(';')));
      if (dialog.ShowDialog((Eto.Forms.Control)null) != Eto.Forms.DialogResult.Ok) return false;
      FileName = dialog.FileName;
      FileNames = dialog.Filenames != null ? System.Linq.Enumerable.ToArray(dialog.Filenames) : new[] { FileName };
      return true;
    }
  }
}
