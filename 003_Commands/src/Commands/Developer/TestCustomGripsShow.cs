/*
 * Adds a cubic NURBS surface and a cubic NURBS curve to the document, turns on custom grips for
 * each, redraws, and prints manual test steps to the command line. Before adding anything, it
 * registers two grips-enabler callbacks, each keyed by its grips type. These callbacks rebuild the
 * custom grips when Rhino asks how to put them back, for example after a drag replaces the object.
 * A static flag shared by all runs keeps that registration to one per process.
 */
using System;
using System.Collections.Generic;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Geometry;

namespace Commands.Commands.Developer {
  /// <summary>
  /// Puts a surface and a curve in the document both carrying CUSTOM grips, and
  /// leaves them there for a human to exercise.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestCustomGripsShow : Command {
    public override string EnglishName { get { return "TestCustomGripsShow"; } }

    /// <summary>
    /// Once this is true, later runs skip registration, so a second run does not register duplicate
    /// enablers.
    /// </summary>
    static bool g_enablers_registered = false;

    /// <summary>
    /// RunCommand calls this first, before it enables any grips, so enablers exist for both grip
    /// types by the time a grip is dragged.
    /// </summary>
    static void RegisterEnablers() {
      if ( g_enablers_registered )
        return;
      // The flag is set before the calls below, so if a registration throws it is not tried again
      // on a later run.
      g_enablers_registered = true;

      // Each callback is paired with the grips type it recreates.
      CustomObjectGrips.RegisterGripsEnabler(
        new TurnOnGripsEventHandler(TurnOnSurfaceGrips),
        typeof(BillSurfaceTestGrips));
      CustomObjectGrips.RegisterGripsEnabler(
        new TurnOnGripsEventHandler(TurnOnCurveGrips),
        typeof(BillCurveTestGrips));
    }

    /// <summary>
    /// Only a brep with exactly one face gets grips, so polysurfaces and non-brep objects are
    /// skipped without error. This matches the single-face brep that RunCommand adds.
    /// </summary>
    static void TurnOnSurfaceGrips(RhinoObject obj) {
      BrepObject brepObj = obj as BrepObject;
      if ( brepObj == null )
        return;
      Brep brep = brepObj.BrepGeometry;
      if ( brep == null || brep.Faces.Count != 1 )
        return;
      // capture a COPY of the surface - the face is owned by the brep
      NurbsSurface nurbsSurface = brep.Faces[0].ToNurbsSurface();
      if ( nurbsSurface == null )
        return;
      // The second argument is false here, the same as in RunCommand.
      brepObj.EnableCustomGrips(new BillSurfaceTestGrips(nurbsSurface, false));
    }

    /// <summary>
    /// The curve geometry is used directly when it is already NURBS, and converted otherwise. The
    /// null-conditional chain gives null for a non-curve object or a failed conversion, and then
    /// nothing happens.
    /// </summary>
    static void TurnOnCurveGrips(RhinoObject obj) {
      CurveObject curveObj = obj as CurveObject;
      NurbsCurve nurbsCurve = curveObj?.CurveGeometry as NurbsCurve
                              ?? curveObj?.CurveGeometry?.ToNurbsCurve();
      if ( nurbsCurve == null )
        return;
      // A non-null nurbsCurve can only come through a non-null curveObj, so this call cannot hit a
      // null object.
      curveObj.EnableCustomGrips(new BillCurveTestGrips(nurbsCurve));
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode) {
      RegisterEnablers();

      // A 4x4 cubic patch whose interior control points are visibly raised, so
      // moving one is obvious on screen.
      var points = new List<Point3d>();
      // The height is 0.6*(u-1.5)*(v-1.5), which makes a saddle. At corner (0,0) it is 1.35, at
      // (1,1) it is 0.15, and at (1,2) it is -0.15. Points are added with v in the inner loop, so
      // each run of four shares one u.
      for ( int u = 0; u < 4; u++ )
        for ( int v = 0; v < 4; v++ )
          points.Add(new Point3d(u, v, 0.6 * (u - 1.5) * (v - 1.5)));
      // Four points each way at degree 3 gives a single cubic span in both directions.
      NurbsSurface nurbsSurface = NurbsSurface.CreateFromPoints(
        points, 4, 4, 3, 3);
      if ( nurbsSurface == null ) {
        RhinoApp.WriteLine("{0}: could not build the test surface.", EnglishName);
        return Result.Failure;
      }

      // Wrapping the surface in a one-face brep is what TurnOnSurfaceGrips requires when it
      // restores grips later.
      Guid srfId = doc.Objects.AddBrep(Brep.CreateFromSurface(nurbsSurface));
      // If the lookup comes back null, or the cast fails, it is reported below as a failure.
      BrepObject srfObj = doc.Objects.Find(srfId) as BrepObject;
      if ( srfObj == null || !srfObj.EnableCustomGrips(
             new BillSurfaceTestGrips(nurbsSurface, false)) ) {
        RhinoApp.WriteLine("{0}: could not put custom grips on the surface.", EnglishName);
        return Result.Failure;
      }

      // A degree-3 curve with 4 control points, drawn well away from the surface.
      var cvPts = new[] {
        new Point3d(0, 6, 0), new Point3d(1, 7, 0),
        new Point3d(2, 6, 0), new Point3d(3, 7, 0) };
      // Four control points at degree 3 make one cubic span. The `as` cast yields null for any
      // other curve type.
      NurbsCurve nurbsCurve = Curve.CreateControlPointCurve(cvPts, 3) as NurbsCurve;
      if ( nurbsCurve == null ) {
        RhinoApp.WriteLine("{0}: could not build the test curve.", EnglishName);
        return Result.Failure;
      }

      Guid crvId = doc.Objects.AddCurve(nurbsCurve);
      RhinoObject crvObj = doc.Objects.Find(crvId);
      // If this fails, the surface added above stays in the document.
      if ( crvObj == null || !crvObj.EnableCustomGrips(
             new BillCurveTestGrips(nurbsCurve)) ) {
        RhinoApp.WriteLine("{0}: could not put custom grips on the curve.", EnglishName);
        return Result.Failure;
      }

      // Redraws so the grips are visible before the user reads the steps.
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

      // Both objects and their grips stay in the document; nothing removes them.
      return Result.Success;
    }
  }
}
