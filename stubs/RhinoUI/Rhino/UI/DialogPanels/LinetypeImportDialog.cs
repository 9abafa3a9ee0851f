// Stand-in for the host's linetype import dialog: picks a linetype pattern file (.lin), lists its linetypes with
// check boxes, and asks what to do when an imported linetype's name is taken.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;

namespace Rhino.UI.DialogPanels
{
  public class LinetypeImportDialog : Forms.CommandDialog
  {
    /// <summary>A linetype read from the file and whether it is to be imported.</summary>
    public class ImportItem : ViewModel
    {
      bool m_checked = true;
      public Linetype Linetype { get; set; }
      public string Name => Linetype?.Name;
      public bool Checked { get => m_checked; set => SetProperty(value, ref m_checked); }
    }

    /// <summary>Asks for a linetype pattern file; Linetypes stays empty when none is picked or it holds none.</summary>
    public LinetypeImportDialog(RhinoDoc doc, Window owner)
    {
      Document = doc;
      Title = Localization.LocalizeString("Import Linetypes", 1781);
      var file_dialog = new Rhino.UI.OpenFileDialog { Title = Title, Filter = Localization.LocalizeString("Linetype files", 0) + " (*.lin)|*.lin" };
      if (file_dialog.ShowOpenDialog() && System.IO.File.Exists(file_dialog.FileName))
      {
        FileName = file_dialog.FileName;
        foreach (var lt in Linetype.ReadFromFile(FileName))
          Linetypes.Add(new ImportItem { Linetype = lt });
      }
      var grid = new GridView { DataStore = Linetypes, Height = 300 };
      grid.Columns.Add(new GridColumn { DataCell = new CheckBoxCell { Binding = Binding.Property((ImportItem i) => (bool?)i.Checked).Convert(v => v, v => v ?? false) }, Editable = true });
      grid.Columns.Add(new GridColumn { DataCell = new TextBoxCell { Binding = Binding.Property((ImportItem i) => i.Name) }, HeaderText = Localization.LocalizeString("Name", 1778) });
      Content = new StackLayout
      {
        Padding = new Padding(10),
        Spacing = 10,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Items = { new Label { Text = Localization.LocalizeString("Select linetypes to import", 1780) }, new StackLayoutItem(grid, true) }
      };
    }

    public RhinoDoc Document { get; }
    /// <summary>The file the linetypes were read from (null when none was picked).</summary>
    public string FileName { get; }
    public ObservableCollection<ImportItem> Linetypes { get; } = new ObservableCollection<ImportItem>();

    /// <summary>Asks whether an imported linetype replaces the document's one of the same name: 0 Cancel, 1 Yes,
    /// 2 Yes to all, 3 No, 4 No to all (Cancel when the dialog is closed otherwise).</summary>
    public static int ImportLinetypeNameConflictDialog(Linetype importedLinetype, Linetype existingLinetype)
    {
      var dialog = new Dialog<int> { Title = Localization.LocalizeString("Import Linetypes", 1781), Result = 0, Padding = new Padding(10) };
      var buttons = new StackLayout { Orientation = Orientation.Horizontal, Spacing = 6 };
      var choices = new[] { ("Yes", 1), ("Yes To All", 2), ("No", 3), ("No To All", 4), ("Cancel", 0) };
      foreach (var (text, value) in choices)
      {
        var button = new Button { Text = Localization.LocalizeString(text, 0) };
        button.Click += (s, e) => dialog.Close(value);
        buttons.Items.Add(button);
      }
      var name = existingLinetype?.Name ?? importedLinetype?.Name;
      dialog.Content = new StackLayout
      {
        Spacing = 10,
        Items = { new Label { Text = Localization.LocalizeString("A linetype named " + name + " already exists.\nDo you want to replace it with the imported one?", 0) }, buttons }
      };
      return dialog.ShowModal(RhinoEtoApp.MainWindow);
    }
  }
}
