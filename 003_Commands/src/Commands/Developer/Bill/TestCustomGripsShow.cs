/*
 * Registers, once per session, callbacks that restore these custom grips on a single-face brep or
 * on a curve. It then builds a saddle-shaped 4x4 NURBS surface and a degree-3 curve, adds both to
 * the document with custom grips enabled, and prints manual steps for checking them. The objects
 * stay in the document after the command ends. Any failure to build an object or attach grips
 * prints a message and returns Failure.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Geometry;

namespace Commands.Commands.Developer.Bill
{
  // Interactive half of the custom-grips checks - what TestCustomGripsPlumbing
  // cannot reach, because _MoveUVN and the gumball frame live in UI code.
  //
  // Builds a NURBS surface and a degree-3 NURBS curve, each with custom grips,
  // and leaves them in the document so they can be dragged and tested by hand.
  [CommandStyle(Style.Hidden)]
  public class TestCustomGripsShow : Command
  {
    /// <summary>
    /// Static, so it lasts across runs of the command within the session. It is set before the two
    /// registrations, so a second run registers nothing.
    /// </summary>
    static bool g_enablers_registered;

    public override string EnglishName { get { return "TestCustomGripsShow"; } }

    // Registered once per session, so that finishing a drag puts these grips
    // back rather than Rhino's own control points.
    static void RegisterEnablers()
    {
      if (g_enablers_registered) return;
      g_enablers_registered = true;
      // Each callback is tied to its grips type. When a finished drag replaces the object, Rhino
      // calls the matching callback to put the grips back, as printed step 0 describes.
      CustomObjectGrips.RegisterGripsEnabler(TurnOnSurfaceGrips, typeof(BillSurfaceTestGrips));
      CustomObjectGrips.RegisterGripsEnabler(TurnOnCurveGrips, typeof(BillCurveTestGrips));
    }

    /// <summary>
    /// Restores surface grips only on a brep with exactly one face, converting that face to a NURBS
    /// surface. Any other object returns with its grips left as they are.
    /// </summary>
    static void TurnOnSurfaceGrips(RhinoObject obj)
    {
      var bobj = obj as BrepObject;
      var brep = null == bobj ? null : bobj.BrepGeometry;
      if (null == brep || 1 != brep.Faces.Count)
        return;
      var surface = brep.Faces[0].ToNurbsSurface();
      if (null != surface)
        bobj.EnableCustomGrips(new BillSurfaceTestGrips(surface, false));
    }

    static void TurnOnCurveGrips(RhinoObject obj)
    {
      var cobj = obj as CurveObject;
      if (null == cobj || null == cobj.CurveGeometry)
        return;
      // A curve that is already NURBS is used as is, and any other curve is converted. A null
      // conversion leaves the object without custom grips.
      var original = cobj.CurveGeometry as NurbsCurve;
      if (null == original)
        original = cobj.CurveGeometry.ToNurbsCurve();
      if (null != original)
        cobj.EnableCustomGrips(new BillCurveTestGrips(original));
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Registration comes first so the callbacks are in place before the first drag on the
      // objects made below.
      RegisterEnablers();

      var pts = new List<Point3d>();
      for (int u = 0; u < 4; u++)
        for (int v = 0; v < 4; v++)
          pts.Add(new Point3d(u, v, 0.6 * (u - 1.5) * (v - 1.5)));
      var surface = NurbsSurface.CreateFromPoints(pts, 4, 4, 3, 3);
      if (null == surface) { RhinoApp.WriteLine("{0}: could not build the test surface.", EnglishName); return Result.Failure; }

      var sid = doc.Objects.AddBrep(Brep.CreateFromSurface(surface));
      var sobj = doc.Objects.Find(sid) as BrepObject;
      if (null == sobj || !sobj.EnableCustomGrips(new BillSurfaceTestGrips(surface, false))) { RhinoApp.WriteLine("{0}: could not put custom grips on the surface.", EnglishName); return Result.Failure; }

      // Degree 3, 4 control points.
      var curve = Curve.CreateControlPointCurve(new[] {
        new Point3d(0, 6, 0), new Point3d(1, 7, 0), new Point3d(2, 6, 0), new Point3d(3, 7, 0) }, 3) as NurbsCurve;
      // The as-cast yields null when the created curve is not a NurbsCurve, and this line turns
      // that into Failure.
      if (null == curve) { RhinoApp.WriteLine("{0}: could not build the test curve.", EnglishName); return Result.Failure; }

      var cid = doc.Objects.AddCurve(curve);
      var cobj = doc.Objects.Find(cid);
      // Find returns the base object type, and EnableCustomGrips is called on it directly without
      // a cast to CurveObject.
      if (null == cobj || !cobj.EnableCustomGrips(new BillCurveTestGrips(curve))) { RhinoApp.WriteLine("{0}: could not put custom grips on the curve.", EnglishName); return Result.Failure; }

      // Redraw so the new objects and their grips are visible before the instructions print.
      doc.Views.Redraw();
      RhinoApp.WriteLine(new string('=', 62));
      RhinoApp.WriteLine("A surface and a curve are in the document with custom grips on.");
      RhinoApp.WriteLine("Nothing here cleans up - delete them when you are done.");
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("0. Drag one grip and let go. Finishing a drag replaces the object, and");
      RhinoApp.WriteLine("   Rhino asks CRhinoObject::GripsEnabler how to put the grips back. These");
      RhinoApp.WriteLine("   grips should come back. Rhino's own control points coming back instead");
      RhinoApp.WriteLine("   means that lookup is choosing by grips type again, and every step below");
      RhinoApp.WriteLine("   is then testing native grips rather than these.");
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("1. Gumball, Align to Object. Select one surface grip.");
      RhinoApp.WriteLine("   Before the fix the gumball fell back to world axes, because no grip");
      RhinoApp.WriteLine("   reported directions and the gumball counted none. It should now take");
      RhinoApp.WriteLine("   its frame from the grip, and a different grip should give a different");
      RhinoApp.WriteLine("   frame - same frame on every grip means the index or cache is wrong.");
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("2. MoveUVN. Select surface grips, run _MoveUVN, drag U, V and N.");
      RhinoApp.WriteLine("   Before the fix every mode was a no-op. The surface should deform.");
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("3. Arrow-key nudge with nudge mode set to UVN, on a surface grip.");
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("4. Double-click a control polygon line between two grips, on the surface");
      RhinoApp.WriteLine("   and again on the curve. The whole row of control points along that line");
      RhinoApp.WriteLine("   should select. This is the only way to reach the four owner accessors");
      RhinoApp.WriteLine("   from the UI: it finds the two grips bounding the segment through");
      RhinoApp.WriteLine("   NurbsSurface/NurbsSurfaceGrip, or NurbsCurve/NurbsCurveGrip, then walks");
      RhinoApp.WriteLine("   outward with NeighborGrip. Nothing selecting means the accessors are not");
      RhinoApp.WriteLine("   reaching these grips; only the two adjacent points selecting means they");
      RhinoApp.WriteLine("   are, and the walk is stopping.");
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("Not worth running: _SelU and _SelV only walk NeighborGrip, which predates");
      RhinoApp.WriteLine("this work. _Dir preserves a control point selection across a reverse, but");
      RhinoApp.WriteLine("CRhinoGetObject deselects grips before post-select by design");
      RhinoApp.WriteLine("(rhino3GetObject.cpp:2949), so reaching it needs the object and the grip");
      RhinoApp.WriteLine("both pre-selected, and step 4 covers the same accessors without the fight.");
      RhinoApp.WriteLine(new string('=', 62));
      return Result.Success;
    }
  }
}
