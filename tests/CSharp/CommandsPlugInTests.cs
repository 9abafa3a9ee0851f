using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>Part 003: the planar Boolean tools and what the commands plug-in registers, from the host.</summary>
  [Collection("Host commands")]
  public class CommandsPlugInTests
  {
    static System.Guid Square(Rhino.RhinoDoc doc, double x, double y, double size)
    {
      var loop = new Polyline(new[] { new Point3d(x, y, 0), new Point3d(x + size, y, 0), new Point3d(x + size, y + size, 0), new Point3d(x, y + size, 0), new Point3d(x, y, 0) });
      return doc.Objects.AddBrep(Brep.CreatePlanarBreps(loop.ToPolylineCurve(), 0.001)[0]);
    }

    [Fact]
    public void PlanarUnionAndPlanarIntersectionReplaceTheOverlappingSquares()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = Square(s.Doc, 0, 0, 2); var b = Square(s.Doc, 1, 1, 2);
        s.Run("PlanarUnion " + a + " " + b + " \"\"");
        var union = Assert.Single(s.Doc.Objects).Geometry as Brep;
        Assert.Equal(7.0, union.GetArea(), 6);

        a = Square(s.Doc, 10, 0, 2); b = Square(s.Doc, 11, 1, 2);
        s.Run("PlanarIntersection " + a + " " + b);
        var overlap = s.Doc.Objects.Select(o => o.Geometry).OfType<Brep>().Single(g => g.GetBoundingBox(true).Min.X >= 10);
        Assert.Equal(1.0, overlap.GetArea(), 6);
        Assert.Equal(new Point3d(11, 1, 0), overlap.GetBoundingBox(true).Min);

        // Squares apart have no intersection: the originals stay.
        a = Square(s.Doc, 20, 0, 1); b = Square(s.Doc, 30, 0, 1);
        s.Run("PlanarIntersection " + a + " " + b);
        Assert.Contains("Command PlanarIntersection: Nothing", s.Text);
        Assert.NotNull(s.Doc.Objects.FindId(a));
      }
    }
    [Fact]
    public void NamedSelectionsSavesTheSelectionAndSelectsItAgainByName()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddPoint(new Point3d(0, 0, 0));
        var b = s.Doc.Objects.AddPoint(new Point3d(1, 0, 0));
        s.Run("-NamedSelections Save Empty");
        Assert.Contains("No selected objects found", s.Text);
        s.Doc.Objects.FindId(a).Select(true);
        s.Run("-NamedSelections Save Corner");
        s.Doc.Objects.UnselectAll();
        s.Run("-NamedSelections List");
        Assert.Contains("Corner", s.Text);
        s.Run("-NamedSelections Select Corner");
        Assert.True(s.Doc.Objects.FindId(a).IsSelected(false) > 0);
        Assert.Equal(0, s.Doc.Objects.FindId(b).IsSelected(false));

        // Interactive, the command opens the Named Selections panel of the document.
        s.Run("NamedSelections");
        var id = Commands.UI.NamedSelectionsPanel.PanelId;
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        Assert.IsType<Commands.UI.NamedSelectionsPanel>(Rhino.UI.Panels.GetPanel(id, s.Doc.RuntimeSerialNumber));
      }
    }
    [Fact]
    public void LicensesPageListsNoLicenceWhileTheLicenceServiceRefuses()
    {
      using (var s = new CommandsTests.Session())
      {
        // The plug-in adds the page to the Options dialog through the view model.
        var vm = typeof(Commands.Commands.PointCommand).Assembly.GetType("Commands.ViewModels.LicenseOptionsViewModel");
        var pages = new System.Collections.Generic.List<Rhino.UI.OptionsDialogPage>();
        vm.GetMethod("OptionsDialogPages").Invoke(null, new object[] { pages });
        var page = Assert.Single(pages);
        Assert.Equal("Licenses", page.EnglishPageTitle);
        var panel = Assert.IsAssignableFrom<Eto.Forms.Panel>(page.PageControl);
        Assert.True(page.OnActivate(true));
        var labels = ((Eto.Forms.Container)panel.Content).Children.OfType<Eto.Forms.Label>().Select(l => l.Text);
        Assert.Contains("There are no licenses to display", labels);
      }
    }
    [Fact]
    public void SubDRevolvedPrimitivesAddControlNetsWithTheTypedCounts()
    {
      using (var s = new CommandsTests.Session())
      {
        SubD Last() => s.Doc.Objects.OfType<SubDObject>().Last().SubDGeometry;
        s.Run("SubDCylinder VerticalFaces=2 AroundFaces=6 CapStyle=3 0,0,0 1 2");
        Assert.Equal(6 * 2 + 6 + 6, Last().FaceCount);
        Assert.True(Last().IsSolid);
        Assert.Equal(2.0, Last().GetBoundingBox(true).Max.Z, 9);

        s.Run("SubDCone VerticalFaces=2 AroundFaces=6 CapStyle=4 5,0,0 1 3");
        Assert.Equal(6 + 6 + 3, Last().FaceCount); // a quad row, a triangle row to the apex, a base of quads
        Assert.Equal(3.0, Last().GetBoundingBox(true).Max.Z, 9);

        s.Run("SubDTruncatedCone VerticalFaces=1 AroundFaces=8 CapStyle=3 0,5,0 2 1 1");
        Assert.Equal(8 * 3, Last().FaceCount);

        s.Run("SubDTorus VerticalFaces=4 AroundFaces=8 0,0,10 3 1");
        Assert.Equal(32, Last().FaceCount);
        Assert.Equal(8.0, Last().GetBoundingBox(true).Diagonal.X, 9);

        s.Run("SubDEllipsoid VerticalFaces=4 AroundFaces=6 0,0,-10 3 2 1");
        var box = Last().GetBoundingBox(true);
        Assert.Equal(6 + 2 * 6 + 6, Last().FaceCount);
        Assert.Equal(6.0, box.Diagonal.X, 6);
        Assert.Equal(2.0, box.Diagonal.Z, 6);

        s.Run("SubDTorus 0,0,0 0");
        Assert.Contains("Command SubDTorus: Cancel", s.Text);
      }
    }
  }
}
