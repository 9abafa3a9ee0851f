/*
 * Runs the EditOptions command. It builds the view model's settings dictionary first. It then
 * shows that view model in a resizable modal dialog or, outside interactive mode, dumps the
 * settings to the command line. Both paths read the same freshly built view model, so
 * BuildSettingsDictionary must run before either branch.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Forms;
using CommandDialog = Rhino.UI.Forms.CommandDialog;
using Control = Eto.Forms.Control;
using Label = Eto.Forms.Label;
using Result = Rhino.Commands.Result;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class EditOptionsCommand : Rhino.Commands.Command
  {
    /// <summary>
    /// Rhino constructs the command object, and the constructor records it so Instance points to
    /// the most recently constructed one.
    /// </summary>
    public EditOptionsCommand()
    {
      Instance = this;
    }

    ///<summary>The only instance of the EditOptionsCommand command.</summary>
    public static EditOptionsCommand Instance { get; private set; }

    public override string EnglishName => "EditOptions";
    
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var viewModel = new global::Commands.ViewModels.EditOptionsViewModel();

      RhinoApp.WriteLine("Processing plug-ins");
      RhinoApp.WriteLine("________________________________________________________________________________");
      viewModel.BuildSettingsDictionary();
      
      // Any mode other than Interactive, such as a script or macro, gets the text dump instead of
      // the dialog.
      return mode != RunMode.Interactive ? RunScripted(viewModel) : RunInteractive(viewModel);
    }

    private Result RunInteractive(ViewModels.EditOptionsViewModel viewModel)
    {
      var dialog = new CommandDialog();
      dialog.Title = Localization.LocalizeString("Edit Options", 114);

      dialog.Content = new global::Commands.UI.EditOptionsPanel();

      dialog.ClientSize = new Size(600, 400);
      dialog.Resizable = true;
      dialog.DataContext = viewModel;
      dialog.ShowModal(RhinoEtoApp.MainWindow);

      return Result.Success;
    }
    
    private Result RunScripted(ViewModels.EditOptionsViewModel viewModel)
    {
      RhinoApp.WriteLine("================================================================================");
      RhinoApp.WriteLine("All settings");
      RhinoApp.WriteLine("================================================================================");
      viewModel.DumpSettings();
      return Result.Success;
    }
  }
}
