/*
 * Opens the extended rich text area test app's main form with Rhino styling; Show is modeless, so
 * the command returns while the form stays open.
 */
using Eto.ExtendedRichTextArea.TestApp;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden | Style.Transparent)]
  public class TestEtoExtendedRichTextArea : Rhino.Commands.Command

{
  public override string EnglishName => "TestEtoExtendedRichTextArea";

  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    var mainForm = new MainForm();
    mainForm.UseRhinoStyle();
    mainForm.Show();
    
    return Result.Success;
  }
}
}
