/*
 * A hidden test command that lets the user pick an .rui file and opens a comparison dialog for it
 * over the document's main window.
 */
using Rhino;
using Rhino.Commands;
using Rhino.FileIO;
using Rhino.UI;
using Rhino.UI.Internal.RuiCompare;
using RHC = Rhino.Commands;

namespace Commands.Commands.TabPanels
{
    [RHC.CommandStyleAttribute(RHC.Style.Hidden)]
    public class TestCompareRuiCommand : RHC.Command
    {
        public TestCompareRuiCommand() { }

        public override string EnglishName => "TestCompareRui";

        protected override RHC.Result RunCommand(RhinoDoc doc, RunMode runMode)
        {
            // The picker starts in the "UI" subfolder of the data folder that GetDataFolder
            // returns.
            var openFileDialog = new OpenFileDialog
            {
                Title = "TestCompareRui",
                Filter = "RUI files (*.rui)|*.rui",
                InitialDirectory = System.IO.Path.Combine(ApplicationSettings.FileSettings.GetDataFolder(true), "UI"),
            };

            if (!openFileDialog.ShowOpenDialog())
                return Result.Cancel;

            var mainWindow = RhinoEtoApp.MainWindowForDocument(doc);

            // The command's result is whatever the comparison dialog returns.
            return RuiCompareDialog.ShowFor(openFileDialog.FileName, mainWindow);
        }
    }
}
