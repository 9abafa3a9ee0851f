/*
 * Two commands that build a planar grid mesh or a box mesh from picked corners and face counts.
 * Each keeps its counts in fields seeded from saved settings and lets the picking prompt change
 * them. The counts are written back only after the mesh was added, so a cancel or failure leaves
 * the stored counts unchanged.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;

namespace Commands.Commands
{
  public class MeshPlaneCommand : Command
  {
    int m_num_x = 10;
    int m_num_y = 10;
    public override string EnglishName => LOC.COMMANDNAME("MeshPlane");
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Bounds of 1 and int.MaxValue keep at least one face in each direction.
      m_num_x = Settings.GetInteger("XCount", m_num_x, 1, int.MaxValue);
      m_num_y = Settings.GetInteger("YCount", m_num_y, 1, int.MaxValue);
      Point3d[] rect;
      Result rc = RhinoGet.GetRectangleWithCounts(1, ref m_num_x, 1, ref m_num_y, out rect);
      if (rc == Result.Success)
      {
        // The plane's origin is corner 0, with axes toward corners 1 and 3; corners 0 and 2 are
        // diagonal, so their plane parameters give the u and v ranges. Example: a 4 by 2 rectangle
        // starting at the origin yields u from 0 to 4 and v from 0 to 2.
        Plane plane = new Plane(rect[0], rect[1], rect[3]);
        plane.ClosestParameter(rect[0], out double s0, out double t0);
        plane.ClosestParameter(rect[2], out double s1, out double t1);
        Interval domain_u = new Interval(s0, s1);
        Interval domain_v = new Interval(t0, t1);
        Mesh mesh = Mesh.CreateFromPlane(plane, domain_u, domain_v, m_num_x, m_num_y);
        if (System.Guid.Empty == doc.Objects.AddMesh(mesh))
          return Result.Failure;

        doc.Views.Redraw();

        Settings.SetInteger("XCount", m_num_x);
        Settings.SetInteger("YCount", m_num_y);
      }
      return rc;
    }
  }


  public class MeshBoxCommand : Command
  {
    int m_num_x = 10;
    int m_num_y = 10;
    int m_num_z = 10;
    public override string EnglishName => LOC.COMMANDNAME("MeshBox");
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      m_num_x = Settings.GetInteger("XCount", m_num_x, 1, int.MaxValue);
      m_num_y = Settings.GetInteger("YCount", m_num_y, 1, int.MaxValue);
      m_num_z = Settings.GetInteger("ZCount", m_num_z, 1, int.MaxValue);
      Point3d[] box_corners;
      Result rc = RhinoGet.GetBoxWithCounts(1, ref m_num_x, 1, ref m_num_y, 1, ref m_num_z, out box_corners);
      if (rc == Result.Success)
      {
        Mesh mesh = Mesh.CreateFromBox(box_corners, m_num_x, m_num_y, m_num_z);

        if (System.Guid.Empty == doc.Objects.AddMesh(mesh))
          return Result.Failure;

        doc.Views.Redraw();

        Settings.SetInteger("XCount", m_num_x);
        Settings.SetInteger("YCount", m_num_y);
        Settings.SetInteger("ZCount", m_num_z);
      }
      return rc;
    }
  }
}
