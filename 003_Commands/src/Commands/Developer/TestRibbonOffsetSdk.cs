/*
 * Hidden command that runs the SDK ribbon offset on the first preselected curve with fixed
 * parameters. It adds every returned piece to the document: ribbon breps, centerline curves,
 * profile curves and the offset curve itself. There is no prompt, so without a selected curve the
 * command cancels.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using System.Linq;

namespace Commands.Commands.Developer
{
	[CommandStyle(Style.Hidden)]
  public class TestRibbonOffsetSdk : Command
  {
    public override string EnglishName => "TestRibbonOffsetSDK";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Only the first selected curve is used, and other selected objects are ignored.
      Curve curve = doc.Objects.GetSelectedObjects(false, false)
        .FirstOrDefault(c => c.ObjectType == Rhino.DocObjects.ObjectType.Curve)?.Geometry as Curve;
      if (curve == null)
        return Result.Cancel;

      // Fixed test values; only the tolerance follows the document.
      var ribbonParams = new RibbonOffsetParameters()
      {
        AlignCrossSections = false,
        BlendRadius = 1.0,
        OffsetTolerance = doc.ModelAbsoluteTolerance,
        OffsetDistance = 6,
        OffsetLocation = new Point3d(50,0,0),
        RibbonSurfaceGenerationMethod = RibbonOffsetSurfaceMethod.V7Legacy,
      };
      var offsetRibbon = curve.RibbonOffset(ribbonParams, out Curve[] centerlines, out Curve[] profiles, out Brep[] ribbons);
      // Each output array is checked on its own because any of them may be null or empty.
      if (ribbons != null && ribbons.Any())
      {
        foreach (var ribbon in ribbons)
          doc.Objects.AddBrep(ribbon);
      }

      if (centerlines != null && centerlines.Any())
      {
        foreach (var centerline in centerlines)
          doc.Objects.AddCurve(centerline);
      }

      if (profiles != null && profiles.Any())
      {
        foreach (var profile in profiles)
          doc.Objects.AddCurve(profile);
      }
      
      // The returned offset curve is added only when the call produced one.
      if (offsetRibbon != null)
        doc.Objects.AddCurve(offsetRibbon);

      return Result.Success;
    }
  }
}
