/*
 * Asks for an RUI file through an open-file dialog and links the toolbar file controller to the
 * chosen path. Any dialog result other than Ok ends the command with Cancel.
 */
using Rhino;
using Rhino.Commands;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class TestLinkRuiFile : Command
    {
        public override string EnglishName => "TestLinkRuiFile";
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            if (Rhino.UI.Internal.TabPanels.ToolBarFileController.GetRuiOpenFileName(out string rui_path) != Eto.Forms.DialogResult.Ok)
                return Result.Cancel;

            Rhino.UI.Internal.TabPanels.ToolBarFileController.LinkToFile(rui_path);

            return Result.Success;
        }
    }
}
