/*
 * Exports one loaded toolbar file to a .rui file that the user chooses. When the new toolbars are
 * on, it instead opens the RUI Explorer dialog for the document's UI instance and returns that
 * dialog's result. Otherwise the nested ContentPanel shows a modal list of toolbar files and hands
 * back the chosen file's controller. A save dialog then picks the destination, and WriteRui writes
 * to it. Batch runs are refused because every path needs a dialog.
 */
namespace Commands.Commands.TabPanels;

using System;

using Eto.Drawing;
using Eto.Forms;
using Command = Rhino.Commands.Command;

using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.Internal.TabPanelDialogs.RuiExplorer;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;

/// <summary>
/// Is the command object, as it must appear or be constructed by the .NET runtime system.
/// Used to create and register a command.
/// </summary>
public class ExportRuiFile : Command
{
  /// <inheritdoc />
  public override string EnglishName
  {
    get { return LOC.COMMANDNAME(nameof(ExportRuiFile)); }
  }

  /// <inheritdoc />
  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    // This check comes first because both branches below show modal dialogs; a batch run returns
    // Cancel, not Failure.
    if (RhinoApp.IsRunningBatchMode)
    {
      RhinoApp.WriteLine(this.EnglishName + " needs a dialog, so it does nothing in a batch run.");
      return Result.Cancel;
    }

    if (ToolbarSettings.UseNewToolbars)
    {
      // If no UI instance can be had for this document's runtime serial number, a diagnostic
      // message is reported and the command fails. It does not fall back to the legacy path.
      if (!UIInstance.TryGetNewOrExistingInstance(doc.RuntimeSerialNumber, out UIInstance instance))
      {
        NewToolBarTabPanelCollectionItem.InformCallum("You should be seeing the RUI Explorer, but you're not.");
        return Result.Failure;
      }
      return RuiExplorerDialog.OpenAt(instance).ShowModal(RhinoEtoApp.MainWindowForDocument(doc));
    }

    var result = ContentPanel.Show(out var file);
    if (result != Result.Success)
      return result;

    // A successful dialog can still give null when the selected item has no File; that case is
    // reported as Failure.
    if (file is null)
      return Result.Failure;

    SaveFileDialog dialog = new()
    {
      Title = Localization.LocalizeString("File to Write", 2340),
      Filters =
      {
        new FileFilter(Localization.LocalizeString("RUI file", this, 2341), "*.rui")
      }
    };

    if (dialog.ShowDialog(RhinoEtoApp.MainWindow) != DialogResult.Ok)
      return Result.Cancel;

    string fileName = dialog.FileName;
    // The extension is added only when missing, compared ignoring case, so "tools" becomes
    // "tools.rui" while "Tools.RUI" is kept as typed.
    if (!fileName.EndsWith(".rui", StringComparison.OrdinalIgnoreCase))
      fileName += ".rui";

    try
    {
      file.WriteRui(fileName);
      return Result.Success;
    }
    catch
    {
      // Any exception from WriteRui lands here. The message box appears only in interactive runs,
      // while the command line always gets the message.
      string message =
        string.Format(Localization.LocalizeString("Error writing RUI file '{0}'", 2342), fileName);

      if (mode == RunMode.Interactive)
        MessageBox.Show(message, MessageBoxType.Error);

      RhinoApp.WriteLine(message);

      return Result.Failure;
    }
  }

  private class ContentPanel : Panel
  {
    public static Result Show(out ToolBarFileController? file)
    {
      using CommandDialog dialog = new()
      {
        Title = Localization.LocalizeString("Select RUI to Write", 2343),
        Resizable = true,
        MinimumSize = new Size(200, 200)
      };

      ContentPanel panel = new();
      dialog.Content = panel;

      // Closing with Success and no selection cancels the close and shows an error, so the dialog
      // stays open until a file is chosen or the user cancels.
      dialog.Closing += (s, e) =>
      {
        if (dialog.Result == Result.Success && panel.ViewModel.SelectedFile is null)
        {
          e.Cancel = true;
          MessageBox.Show(
            Localization.LocalizeString("You must select a file to export", 2344), MessageBoxType.Error);
        }
      };

      Result result = dialog.ShowModal(RhinoEtoApp.MainWindow);
      // The file is read from the view model after the dialog has closed; any result other than
      // Success gives null.
      file = result == Result.Success ? panel.ViewModel.SelectedFile?.File : null;
      return result;
    }
    private ContentPanel()
    {
      ToolBarFilesViewModel viewModel = new(onlyFilesWithRuiFile: false);
      ListBox listBox = new()
      {
        DataStore = viewModel.Files
      };
      // The two-way binding keeps the list selection and the view model's SelectedFile in step,
      // and Show reads SelectedFile.
      listBox.SelectedValueBinding.BindDataContext(
        (ToolBarFilesViewModel m) => m.SelectedFile, DualBindingMode.TwoWay);
      this.Content = listBox;
      this.DataContext = viewModel;
    }

    /// <summary>
    /// Reads the DataContext back by cast, so it is null if the DataContext is replaced with
    /// another type.
    /// </summary>
    public ToolBarFilesViewModel? ViewModel => this.DataContext as ToolBarFilesViewModel;
  }
}
