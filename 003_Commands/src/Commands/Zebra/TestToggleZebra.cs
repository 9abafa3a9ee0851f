/*
 * Hidden test command that flips the zebra setting that chooses between the IsoDrawEffect-based
 * settings and the older ones, prints which UI is now in use, and asks the zebra panel to refresh
 * for the document.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;

using Commands.UI.ZebraAnalysis;

namespace Commands.Commands.Zebra
{
  [CommandStyle(Rhino.Commands.Style.Hidden)]
  public class TestToggleZebra : Command
  {
    public override string EnglishName => "TestToggleZebra";

    protected override Result RunCommand(RhinoDoc doc, RunMode runMode)
    {
      bool useRhino8_1_Zebra = !Rhino.ApplicationSettings.ZebraAnalysisSettings.UseIsoDrawEffectSettings;
      Rhino.ApplicationSettings.ZebraAnalysisSettings.UseIsoDrawEffectSettings = useRhino8_1_Zebra;
      if( useRhino8_1_Zebra )
        RhinoApp.WriteLine("Using New Zebra UI");
      else
        RhinoApp.WriteLine("Using Old Zebra UI");

      ZebraAnalysisPanel.UpdateVisiblePanel(doc);
      return Result.Success;
    }
  }
}
