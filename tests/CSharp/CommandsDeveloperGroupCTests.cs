using System.Linq;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>Developer commands of part 003 (arc blends, object snap toggles, weighted mass properties, centring, linetype usage, parallel views, drag strength, top-row buttons), run from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsDeveloperGroupCTests
  {
    [Fact]
    public void ArcBlendOfASquareCornerIsTwoArcsOfOneRadius()
    {
      using (var s = new CommandsTests.Session())
      {
        // Typed picks meet the curves at their starts: (0,0,0) leaving along +X, (4,4,0) entering along +Y.
        var a = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(-10, 0, 0));
        var b = s.Doc.Objects.AddLine(new Point3d(4, 4, 0), new Point3d(4, 14, 0));
        s.Run("TestMArcBlend " + a + " " + b + " \"\"");
        Assert.Contains("TestMArcBlend: Success", s.Text);
        var blend = s.Doc.Objects.Select(o => o.Geometry).OfType<PolyCurve>().Single();
        var arcs = blend.Explode().OfType<ArcCurve>().ToArray();
        Assert.Equal(2, arcs.Length);
        // At ratio 1 the two arcs are the halves of the quarter circle of radius 4 round (0,4,0).
        foreach (var arc in arcs)
          Assert.Equal(4.0, arc.Radius, 6);
        Assert.Equal(0.0, blend.PointAtStart.DistanceTo(new Point3d(0, 0, 0)), 6);
        Assert.Equal(0.0, blend.PointAtEnd.DistanceTo(new Point3d(4, 4, 0)), 6);
        Assert.Equal(4.0, arcs[0].PointAtEnd.DistanceTo(new Point3d(0, 4, 0)), 6);
      }
    }

    [Fact]
    public void ArcBlendRadiusDifferenceSetsTheRatio()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(-10, 0, 0));
        // Off the quarter circle, so the ratio changes the radii.
        var b = s.Doc.Objects.AddLine(new Point3d(6, 4, 0), new Point3d(6, 14, 0));
        // RadiusDifference asks for the difference of the first radius less the second, then solves the ratio.
        s.Run("TestMArcBlend " + a + " " + b + " RadiusDifference 2 \"\"");
        var arcs = s.Doc.Objects.Select(o => o.Geometry).OfType<PolyCurve>().Single().Explode().OfType<ArcCurve>().ToArray();
        Assert.True(System.Math.Abs(arcs[0].Radius - arcs[1].Radius - 2.0) < 1e-6, s.Text);
        Assert.DoesNotContain("Unable to achieve", s.Text);
      }
    }

    [Fact]
    public void ArcBlendTrimWithoutJoinTrimsTheCurveBackToTheMovedEnd()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(-10, 0, 0));
        var b = s.Doc.Objects.AddLine(new Point3d(4, 4, 0), new Point3d(4, 14, 0));
        // The first end handle is moved 2 along the first curve; the blend starts there.
        s.Run("TestMArcBlend " + a + " " + b + " Trim=Yes 0,0,0 -2,0,0 \"\"");
        Assert.Contains("TestMArcBlend: Success", s.Text);
        Assert.Equal(0.0, ((Curve)s.Doc.Objects.FindId(a).Geometry).PointAtStart.DistanceTo(new Point3d(-2, 0, 0)), 6);
        Assert.Equal(0.0, ((Curve)s.Doc.Objects.FindId(b).Geometry).PointAtStart.DistanceTo(new Point3d(4, 4, 0)), 6);
      }
    }

    [Fact]
    public void OSnapTogglesStoreTheButtonSettingsAndRefreshOpenPanels()
    {
      using (var s = new CommandsTests.Session())
      {
        var ps = Rhino.PersistentSettings.RhinoAppSettings;
        var panel = new Rhino.UI.DialogPanels.SelectionFilterUi();
        // Each option is stored as it is chosen; Enter ends the loop.
        s.Run("TestOSnapToggles OSnapIconSize=24 FilterDisplay=IconOnly FilterCheckedColor=On \"\"");
        Assert.Contains("TestOSnapToggles: Success", s.Text);
        Assert.Equal(24, ps.GetInteger("OSnapIconSize", 0));
        Assert.Equal("IconOnly", ps.GetString("SelectionFilterButtonDisplay", ""));
        Assert.Equal("IconOnly", panel.ButtonDisplay);
        Assert.NotNull(panel.CheckedColor);
        ps.DeleteItem("OSnapIconSize");
        ps.DeleteItem("SelectionFilterButtonDisplay");
        ps.DeleteItem("SelectionFilterUseCheckedColor");
      }
    }

    [Fact]
    public void MassPropWeightedSumTakesThePickedPlanarSurfaces()
    {
      using (var s = new CommandsTests.Session())
      {
        // Planar surfaces are one-face breps in the document.
        var a = s.Doc.Objects.AddBrep(Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(4, 0, 0), new Point3d(4, 4, 0), new Point3d(0, 4, 0), 0.001));
        var b = s.Doc.Objects.AddBrep(Brep.CreateFromCornerPoints(new Point3d(10, 0, 0), new Point3d(20, 0, 0), new Point3d(20, 10, 0), new Point3d(10, 10, 0), 0.001));
        s.Run("TestMassPropWeightedSum " + a + " " + b);
        Assert.Contains("Command TestMassPropWeightedSum: Success", s.Text);
      }
    }

    [Fact]
    public void CenterObjectsCentresACurveOnItsOwnExtent()
    {
      using (var s = new CommandsTests.Session())
      {
        // A cubic arch: its control points reach y = 6, the curve itself y = 4.5.
        var arch = s.Doc.Objects.AddCurve(Curve.CreateControlPointCurve(new[] { new Point3d(0, 0, 0), new Point3d(2, 6, 0), new Point3d(4, 6, 0), new Point3d(6, 0, 0) }, 3));
        s.Run("TestCenterObjects " + arch + " \"\" \"\"");
        Assert.Contains("Command TestCenterObjects: Success", s.Text);
        var curve = ((Rhino.DocObjects.CurveObject)s.Doc.Objects.FindId(arch)).CurveGeometry;
        Assert.True(curve.PointAtStart.DistanceTo(new Point3d(-3, -2.25, 0)) < 1e-9, curve.PointAtStart.ToString());
        Assert.True(curve.PointAt(curve.Domain.Mid).DistanceTo(new Point3d(0, 2.25, 0)) < 1e-9, curve.PointAt(curve.Domain.Mid).ToString());
      }
    }

    [Fact]
    public void CenterObjectsCancelledAtTheMethodPromptLeavesTheObjectsInPlace()
    {
      using (var s = new CommandsTests.Session())
      {
        var line = s.Doc.Objects.AddLine(new Point3d(10, 0, 0), new Point3d(20, 0, 0));
        // The input ends at the method prompt, which cancels it.
        s.Run("TestCenterObjects " + line + " \"\"");
        Assert.Contains("Command TestCenterObjects: Cancel", s.Text);
        var curve = ((Rhino.DocObjects.CurveObject)s.Doc.Objects.FindId(line)).CurveGeometry;
        Assert.Equal(new Point3d(10, 0, 0), curve.PointAtStart);
      }
    }

    [Fact]
    public void LinetypeUsageToggleTurnsTheStoredSettingBackOff()
    {
      using (var s = new CommandsTests.Session())
      {
        var ps = Rhino.PersistentSettings.RhinoAppSettings;
        ps.DeleteItem("LinetypeUsage");
        s.Run("TestLinetypeUsage Toggle");
        Assert.True(ps.GetBool("LinetypeUsage", false));
        s.Run("TestLinetypeUsage Toggle");
        Assert.False(ps.GetBool("LinetypeUsage", true));
        ps.DeleteItem("LinetypeUsage");
      }
    }

    [Fact]
    public void ParallelReflectedMakesTheActiveViewParallel()
    {
      using (var s = new CommandsTests.Session())
      {
        // The active view is the perspective one.
        Assert.False(s.Doc.Views.ActiveView.ActiveViewport.IsParallelProjection);
        s.Run("TestParallelReflected");
        Assert.True(s.Doc.Views.ActiveView.ActiveViewport.IsParallelProjection);
      }
    }

    [Fact]
    public void DragStrengthTestCommandRuns()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestETODragStrength");
        Assert.Contains("TestETODragStrength: Success", s.Text);
      }
    }

    [Fact]
    public void TopRowButtonsSizeFormStoresTheSliderValue()
    {
      using (var s = new CommandsTests.Session())
      {
        var ps = Rhino.PersistentSettings.RhinoAppSettings;
        ps.DeleteItem("TopRowButtonsSize");
        s.Run("SetTopRowButtonsSize");
        Assert.Contains("SetTopRowButtonsSize: Success", s.Text);
        var form = Eto.Forms.Application.Instance.Windows.OfType<Commands.Commands.Developer.TopRowButtonsForm>().Last();
        // The slider takes the stored size, 16 when unset, and writes it back as a whole number.
        Assert.Equal(16, ps.GetInteger("TopRowButtonsSize", 0));
        form.Close();
        ps.DeleteItem("TopRowButtonsSize");
      }
    }
  }
}
