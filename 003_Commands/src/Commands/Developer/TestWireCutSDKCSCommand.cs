/*
 * Runs ten checks of Brep.WireCut against a 20 x 20 x 10 box and prints PASS or FAIL for each,
 * followed by a total. Six checks cut with closed circles or open lines and require non-empty kept
 * and cut-away outputs. Their pieces are moved into columns of the document so the results can be
 * inspected. The last four checks feed invalid input and pass only when the call returns false.
 * The command reports Success only when the fail count is zero.
 */
#pragma warning disable CS1591

using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestWireCutSDKCSCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("TestWireCutSDKCS");

    /// <summary>
    /// Moves each non-null piece in place by (dx, dy) before adding it, so the caller's array holds
    /// the translated breps afterward. Returns how many were added, or 0 for a null array.
    /// </summary>
    static int AddPieces(RhinoDoc doc, Brep[] pieces, double dx, double dy)
    {
      if (pieces == null)
        return 0;
      int added = 0;
      foreach (Brep p in pieces)
      {
        if (p == null)
          continue;
        p.Translate(dx, dy, 0);
        doc.Objects.AddBrep(p);
        added++;
      }
      return added;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Every WireCut call below receives this same tolerance, so the results depend on the
      // document's units and settings.
      double tol = doc.ModelAbsoluteTolerance;
      int pass = 0, fail = 0;

      // Spans x and y from 0 to 20 and z from 0 to 10. If creation fails, the command returns
      // before any check runs and no summary is printed.
      Brep block = Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(20, 20, 10)));
      if (block == null)
        return Result.Failure;

      Brep[] kept, cut_away;
      bool ok;

      // Closed circle radius 3 at (10,10) through the whole block, pulling -Z.
      Circle circle = new Circle(new Plane(new Point3d(10, 10, 15), Vector3d.ZAxis), 3);
      // The circle lies at z = 15, which is 5 above the block's top face. The depth argument is
      // unset here. A pass needs at least one piece in both kept and cut_away.
      ok = block.WireCut(new Curve[] { circle.ToNurbsCurve() }, -Vector3d.ZAxis, RhinoMath.UnsetValue, false, tol, true, out kept, out cut_away) && kept != null && kept.Length >= 1 && cut_away != null && cut_away.Length >= 1;
      if (ok) pass++; else fail++;
      // Null outputs are reported as a count of 0 rather than being dereferenced.
      RhinoApp.WriteLine("1 closed circle through:      {0} (kept={1} cutaway={2})", ok ? "PASS" : "FAIL", kept != null ? kept.Length : 0, cut_away != null ? cut_away.Length : 0);
      // Each check gets its own column 30 units further along x. Kept pieces go at y = 0 and
      // cut-away pieces at y = 30. Since the block is 20 wide, this leaves a 10-unit gap between
      // neighbouring results.
      AddPieces(doc, kept, 30, 0);
      AddPieces(doc, cut_away, 30, 30);

      // Closed circle with an explicit cut depth of 8.
      Circle circle2 = new Circle(new Plane(new Point3d(10, 10, 12), Vector3d.ZAxis), 3);
      ok = block.WireCut(new Curve[] { circle2.ToNurbsCurve() }, -Vector3d.ZAxis, 8, false, tol, true, out kept, out cut_away) && kept != null && kept.Length >= 1 && cut_away != null && cut_away.Length >= 1;
      if (ok) pass++; else fail++;
      RhinoApp.WriteLine("2 closed circle depth 8:      {0} (kept={1} cutaway={2})", ok ? "PASS" : "FAIL", kept != null ? kept.Length : 0, cut_away != null ? cut_away.Length : 0);
      AddPieces(doc, kept, 60, 0);
      AddPieces(doc, cut_away, 60, 30);

      // Closed circle cutting through both sides.
      Circle circle3 = new Circle(new Plane(new Point3d(10, 10, 12), Vector3d.ZAxis), 3);
      // Matches check 2 except that the depth is 4 and the fourth argument is true.
      ok = block.WireCut(new Curve[] { circle3.ToNurbsCurve() }, -Vector3d.ZAxis, 4, true, tol, true, out kept, out cut_away) && kept != null && kept.Length >= 1 && cut_away != null && cut_away.Length >= 1;
      if (ok) pass++; else fail++;
      RhinoApp.WriteLine("3 closed circle both sides:   {0} (kept={1} cutaway={2})", ok ? "PASS" : "FAIL", kept != null ? kept.Length : 0, cut_away != null ? cut_away.Length : 0);
      AddPieces(doc, kept, 90, 0);
      AddPieces(doc, cut_away, 90, 30);

      // Two closed curves, both pulled in -Z.
      Circle piece1 = new Circle(new Plane(new Point3d(5, 5, 15), Vector3d.ZAxis), 2);
      Circle piece2 = new Circle(new Plane(new Point3d(15, 15, 15), Vector3d.ZAxis), 2);
      // Both circles have radius 2, so they cover x and y ranges 3 to 7 and 13 to 17. They stay
      // apart and inside the block, which is why this check demands at least two cut-away pieces.
      ok = block.WireCut(new Curve[] { piece1.ToNurbsCurve(), piece2.ToNurbsCurve() }, -Vector3d.ZAxis, RhinoMath.UnsetValue, false, tol, true, out kept, out cut_away) && kept != null && kept.Length >= 1 && cut_away != null && cut_away.Length >= 2;
      if (ok) pass++; else fail++;
      RhinoApp.WriteLine("4 two circles through:        {0} (kept={1} cutaway={2})", ok ? "PASS" : "FAIL", kept != null ? kept.Length : 0, cut_away != null ? cut_away.Length : 0);
      AddPieces(doc, kept, 120, 0);
      AddPieces(doc, cut_away, 120, 30);

      // Open line pulled in -Z, with a direction hint along X.
      LineCurve line = new LineCurve(new Point3d(-5, 10, 15), new Point3d(25, 10, 15));
      // The line runs from x = -5 to 25, overshooting the block by 5 on each side. This overload
      // takes kept and cut_away by ref, and only kept is checked here.
      ok = block.WireCut(line, -Vector3d.ZAxis, Vector3d.XAxis, RhinoMath.UnsetValue, 0, false, false, tol, true, ref kept, ref cut_away) && kept != null && kept.Length >= 1;
      if (ok) pass++; else fail++;
      RhinoApp.WriteLine("5 open line through:          {0} (kept={1} cutaway={2})", ok ? "PASS" : "FAIL", kept != null ? kept.Length : 0, cut_away != null ? cut_away.Length : 0);
      AddPieces(doc, kept, 150, 0);
      AddPieces(doc, cut_away, 150, 30);

      // Open line notch pulled in -Z, stopping at depth 6 below max height 15.
      LineCurve notch = new LineCurve(new Point3d(10, -5, 12), new Point3d(10, 25, 12));
      ok = block.WireCut(notch, -Vector3d.ZAxis, Vector3d.XAxis, 6, 15, false, false, tol, true, ref kept, ref cut_away) && kept != null && kept.Length >= 1 && cut_away != null && cut_away.Length >= 1;
      if (ok) pass++; else fail++;
      RhinoApp.WriteLine("6 open line notch:            {0} (kept={1} cutaway={2})", ok ? "PASS" : "FAIL", kept != null ? kept.Length : 0, cut_away != null ? cut_away.Length : 0);
      AddPieces(doc, kept, 180, 0);
      AddPieces(doc, cut_away, 180, 30);

      // Closed curve with the open-curve overload is rejected.
      kept = cut_away = null;
      Circle circle4 = new Circle(new Plane(new Point3d(10, 10, 15), Vector3d.ZAxis), 3);
      ok = block.WireCut(circle4.ToNurbsCurve(), -Vector3d.ZAxis, Vector3d.XAxis, RhinoMath.UnsetValue, 0, false, false, tol, true, ref kept, ref cut_away);
      // A pass requires a false return and both outputs still null.
      ok = !ok && kept == null && cut_away == null;
      if (ok) pass++; else fail++;
      RhinoApp.WriteLine("7 closed curve to open API:   {0} (rejected)", ok ? "PASS" : "FAIL");

      // Open curve with the closed-curve overload is rejected.
      kept = cut_away = null;
      ok = block.WireCut(new Curve[] { line }, -Vector3d.ZAxis, RhinoMath.UnsetValue, false, tol, true, out kept, out cut_away);
      ok = !ok && kept == null && cut_away == null;
      if (ok) pass++; else fail++;
      RhinoApp.WriteLine("8 open curve to closed API:   {0} (rejected)", ok ? "PASS" : "FAIL");

      // Zero cut direction is rejected.
      kept = cut_away = null;
      ok = block.WireCut(new Curve[] { circle4.ToNurbsCurve() }, Vector3d.Zero, RhinoMath.UnsetValue, false, tol, true, out kept, out cut_away);
      ok = !ok && kept == null && cut_away == null;
      if (ok) pass++; else fail++;
      RhinoApp.WriteLine("9 zero direction:             {0} (rejected)", ok ? "PASS" : "FAIL");

      // A single-face (non-solid) brep is rejected.
      kept = cut_away = null;
      // A copy of one face gives a single-face, non-solid brep. If the copy is null, reject_ok
      // stays false and the check counts as a failure. Unlike checks 7 to 9, this one tests only
      // the return value.
      Brep face_brep = block.Faces[0].DuplicateFace(false);
      bool reject_ok = false;
      if (face_brep != null)
      {
        Circle circle5 = new Circle(new Plane(new Point3d(10, 10, 15), Vector3d.ZAxis), 3);
        reject_ok = !face_brep.WireCut(new Curve[] { circle5.ToNurbsCurve() }, -Vector3d.ZAxis, RhinoMath.UnsetValue, false, tol, true, out kept, out cut_away);
      }
      if (reject_ok) pass++; else fail++;
      RhinoApp.WriteLine("10 non-solid brep:            {0} (rejected)", reject_ok ? "PASS" : "FAIL");

      RhinoApp.WriteLine("TestWireCutSDKCS: {0} passed, {1} failed", pass, fail);
      // The redraw shows the pieces added by AddPieces.
      doc.Views.Redraw();
      return (fail == 0) ? Result.Success : Result.Failure;
    }
  }
}
