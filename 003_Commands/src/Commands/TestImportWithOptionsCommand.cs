/*
 * Imports a chosen file into the current document through FileSW.Read with default
 * FileSwReadOptions. The open dialog is pre-filled with "test.sldasm". Cancelling it returns
 * Cancel, and otherwise the command returns Success whatever the read produced.
 */
using Rhino.Commands;
using Rhino.FileIO;
using Rhino.UI;

namespace Commands.Commands
{
    [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
    public class TestImportWithOptionsCommand : Command
    {
        public override string EnglishName => "TestImportWithOptions";

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {
            Eto.Forms.OpenFileDialog openDialog = new Eto.Forms.OpenFileDialog();
            openDialog.FileName = @"test.sldasm";
            if (Eto.Forms.DialogResult.Ok != openDialog.ShowDialog(RhinoEtoApp.MainWindow))
                return Result.Cancel;

            FileSwReadOptions options = new FileSwReadOptions();

            FileSW.Read(openDialog.FileName, doc, options);

            return Result.Success;
        }
    }
}
