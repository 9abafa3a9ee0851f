using Commands.Commands.MoveUvn;
using Rhino.Geometry;
using Rhino.UI;
using Xunit;

namespace Tests
{
  /// <summary>MoveUVN: the panel's view model moves surface grips along the surface's U, V and normal.</summary>
  [Collection("Host commands")]
  public class CommandsMoveUvnTests
  {
    [Fact]
    public void GripDraggedAlongNormalOfAFlatSurfaceRisesAndTheCommandCommitsIt()
    {
      using (var s = new CommandsTests.Session())
      {
        var srf = new PlaneSurface(Plane.WorldXY, new Interval(0, 4), new Interval(0, 4)).ToNurbsSurface();
        var id = s.Doc.Objects.AddBrep(srf.ToBrep());
        var obj = s.Doc.Objects.FindId(id);
        obj.GripsOn = true;
        obj.GetGrips()[0].Select(true);

        s.Run("MoveUVN");
        Assert.True(Panels.IsPanelVisible(MoveUvnPanel.PanelId, true));
        var vm = (MoveUvnViewModel)((MoveUvnPanel)Panels.GetPanel(MoveUvnPanel.PanelId)).DataContext;

        // A full drag of the N slider moves the grip one scale along the normal.
        vm.MoveSelectedGripsRelative(0, 0, 64);
        // A run while the panel is open with grips in hand commits them.
        s.Run("MoveUVN");

        ((Brep)s.Doc.Objects.FindId(id).Geometry).Faces[0].UnderlyingSurface().ToNurbsSurface().Points.GetPoint(0, 0, out Point3d p);
        Assert.Equal(new Point3d(0, 0, 1), p);
      }
    }

    [Fact]
    public void GripOfASurfaceObjectMovedAlongItsNormalIsCommitted()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddSurface(new PlaneSurface(Plane.WorldXY, new Interval(0, 4), new Interval(0, 4)).ToNurbsSurface());
        var obj = s.Doc.Objects.FindId(id);
        obj.GripsOn = true;
        obj.GetGrips()[0].Select(true);

        s.Run("MoveUVN");
        var vm = (MoveUvnViewModel)((MoveUvnPanel)Panels.GetPanel(MoveUvnPanel.PanelId)).DataContext;
        vm.MoveSelectedGripsRelative(0, 0, 64);
        s.Run("MoveUVN");

        var g = s.Doc.Objects.FindId(id).Geometry;
        var srf = g as Surface ?? ((Brep)g).Faces[0].UnderlyingSurface();
        srf.ToNurbsSurface().Points.GetPoint(0, 0, out Point3d p);
        Assert.Equal(new Point3d(0, 0, 1), p);
      }
    }
  }
}
