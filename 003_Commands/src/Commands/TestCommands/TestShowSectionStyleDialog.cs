/*
 * Hidden command that opens the section style dialog in Add mode, using a default section style
 * and default objects that ClippingPlaneObjectPropertiesViewModel must already hold. If either is
 * null, the command cancels.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.DialogPanels;
using Rhino.UI.ViewModels;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestShowSectionStyleDialog : Command
  {
    public static TestShowSectionStyleDialog Instance { get; private set; }

    public TestShowSectionStyleDialog()
    {
      Instance = this;
    }

    public override string EnglishName => "TestShowSectionStyleDialog";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (ClippingPlaneObjectPropertiesViewModel.DefaultRhinoObjects == null ||
         ClippingPlaneObjectPropertiesViewModel.DefaultSectionStyle == null)
        return Result.Cancel;

      // open dialog
      ClippingPlaneObjectPropertiesViewModel.StyleDialog = new SectionStyleCommandDialog(doc.RuntimeSerialNumber, ClippingPlaneObjectPropertiesViewModel.DefaultSectionStyle, ClippingPlaneObjectPropertiesViewModel.DefaultRhinoObjects, SectionStyleDialogMode.Add);
      // The dialog is stored in the view model's StyleDialog before it is shown semi-modally, and
      // its result becomes the command result.
      return ClippingPlaneObjectPropertiesViewModel.StyleDialog.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
    }
  }
}
