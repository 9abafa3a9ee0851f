/*
 * Changes a set of attributes on the "Rendered" display mode, saves the mode, loads it again by
 * name and compares each value read back against the value saved before the change. It prints one
 * success or failure line; the command result is Success either way.
 */
using System.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.Display;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestJalveTia6 : Command
  {
    public override string EnglishName
    {
      get { return "TestJalveTia6"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      DisplayModeDescription d = DisplayModeDescription.FindByName("Rendered");
      DisplayPipelineAttributes att = d.DisplayAttributes;

      // Starts true; any attribute that reads back equal to its original value clears it.
      bool bChanged = true;

      DisplayPipelineAttributes.GroundPlaneUsages gpu = att.GroundPlaneUsage;

      // Toggle
      att.GroundPlaneUsage = (att.GroundPlaneUsage == DisplayPipelineAttributes.GroundPlaneUsages.Custom)
          ? DisplayPipelineAttributes.GroundPlaneUsages.ByDocument
          : DisplayPipelineAttributes.GroundPlaneUsages.Custom;

      DisplayPipelineAttributes.LinearWorkflowUsages luw = att.LinearWorkflowUsage;
      att.LinearWorkflowUsage = (att.LinearWorkflowUsage == DisplayPipelineAttributes.LinearWorkflowUsages.Custom)
          ? DisplayPipelineAttributes.LinearWorkflowUsages.ByDocument
          : DisplayPipelineAttributes.LinearWorkflowUsages.Custom;

      bool ppc = att.PreProcessColors;
      att.PreProcessColors = !ppc;

      bool ppt = att.PreProcessTextures;
      att.PreProcessTextures = !ppt;

      // Both gamma values move by +1.0, so they differ from the saved originals.
      float ppg = att.PreProcessGamma;
      att.PreProcessGamma = ppg + 1.0f;

      bool ppfb = att.PostProcessFrameBuffer;
      att.PostProcessFrameBuffer = !ppfb;

      float ppg2 = att.PostProcessGamma;
      att.PostProcessGamma = ppg2 + 1.0f;

      bool fsg = att.FrontFlatShaded;
      att.FrontFlatShaded = !fsg;

      bool focdt = att.FrontOverrideObjectColor;
      att.FrontOverrideObjectColor = !focdt;

      Color frontDiffuse = att.FrontDiffuse;
      // Compares through ToArgb so that only the channel values matter. The new color is whichever
      // of the two named colors the current one is not.
      att.FrontDiffuse = (frontDiffuse.ToArgb() == Color.AntiqueWhite.ToArgb())
          ? Color.PeachPuff
          : Color.AntiqueWhite;

      bool bt = !att.BakeTextures;
      att.BakeTextures = !bt;

      // Update
      DisplayModeDescription.UpdateDisplayMode(d);

      // Reload
      d = DisplayModeDescription.FindByName("Rendered");
      att = d.DisplayAttributes;

      if (att.GroundPlaneUsage == gpu) bChanged = false;
      if (att.LinearWorkflowUsage == luw) bChanged = false;
      if (att.PreProcessColors == ppc) bChanged = false;
      if (att.PreProcessTextures == ppt) bChanged = false;
      if (att.PreProcessGamma == ppg) bChanged = false;
      if (att.PostProcessFrameBuffer == ppfb) bChanged = false;
      if (att.PostProcessGamma == ppg2) bChanged = false;
      if (att.FrontFlatShaded == fsg) bChanged = false;
      if (att.FrontOverrideObjectColor == focdt) bChanged = false;
      if (att.FrontDiffuse.ToArgb() == frontDiffuse.ToArgb()) bChanged = false;
      if (att.BakeTextures == bt) bChanged = false;

      if (bChanged)
      {
        RhinoApp.WriteLine("General Display Property Success");
      }
      else
      {
        RhinoApp.WriteLine("General Display Property FAILED");
      }

      return Result.Success;
    }
  }
}
