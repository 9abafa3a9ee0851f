using Rhino;
using Rhino.Commands;
using Rhino.Geometry;

namespace Commands.Commands.Developer.Bill
{
  // Unions a two-shell brep with a box that overlaps only the near shell and
  // reports whether the far shell is still present in the result.
  [CommandStyle(Style.Hidden)]
  public class TestBillBooleanUnionDropsShell : Command
  {
    public override string EnglishName => "TestBooleanUnionDropsShell";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var tall = Rh74782.MakeBox(0, 1, 0, 1, 0, 1);
      // The second box sits at x 10..11, well apart from the first, so the brep holds two disjoint
      // shells.
      tall.Append(Rh74782.MakeBox(10, 11, 0, 1, 0, 1));
      // Appending raw boxes leaves tolerances, bounding boxes and flags stale; they are refreshed
      // before the brep is reported or unioned.
      tall.SetTolerancesBoxesAndFlags();

      // The bar spans x 0.5..1.5, so it overlaps the near shell only and never touches the far
      // one.
      var bar = Rh74782.MakeBox(0.5, 1.5, 0, 1, 0, 1);

      RhinoApp.WriteLine(string.Format("input:  valid={0}  solid={1}  faces={2}  bbox={3}",
        tall.IsValid, tall.IsSolid, tall.Faces.Count, tall.GetBoundingBox(true)));

      var result = Brep.CreateBooleanUnion(new[] { tall, bar }, 0.001);
      if (result == null)
      {
        RhinoApp.WriteLine("union returned null");
        return Result.Success;
      }

      // Any surviving far shell reaches x = 11, so a largest max X above 5 means it is still
      // present.
      double maxX = 0;
      RhinoApp.WriteLine("result: {0} brep(s)", result.Length);

      foreach (var piece in result)
      {
        var bb = piece.GetBoundingBox(true);
        RhinoApp.WriteLine("        faces={0}  bbox={1}", piece.Faces.Count, bb);

        maxX = System.Math.Max(maxX, bb.Max.X);
        doc.Objects.AddBrep(piece);
      }

      // A null union result returns early and never reaches this check.
      if (maxX > 5)
        RhinoApp.WriteLine("far shell survived - the bug appears to be fixed");
      else
        RhinoApp.WriteLine("BUG: far shell was silently deleted");

      doc.Views.Redraw();
      return Result.Success;
    }
  }

  // A single split input whose outputs are several breps cannot be addressed
  // by a flat one-slot-per-input map.
  [CommandStyle(Style.Hidden)]
  public class TestBillBooleanSplitManyOutputs : Command
  {
    public override string EnglishName => "TestBooleanSplitManyOutputs";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // A bar against a transverse brick is severed into several pieces.
      var bar = Rh74782.MakeBox(0, 10, 0, 1, 0, 1);
      // The cutter extends past the bar in y and z, so it cuts clean through the bar's full
      // cross-section between x 4 and 6.
      var cutter = Rh74782.MakeBox(4, 6, -1, 2, -1, 2);

      // The return value is checked for null before any piece is used.
      var pieces = Brep.CreateBooleanSplit(bar, cutter, 0.001);
      if (pieces == null)
      {
        RhinoApp.WriteLine("CreateBooleanSplit returned null");
        return Result.Success;
      }

      RhinoApp.WriteLine("1 input bar -> {0} output brep(s)", pieces.Length);

      foreach (var p in pieces)
      {
        RhinoApp.WriteLine("        bbox={0}", p.GetBoundingBox(true));
        doc.Objects.AddBrep(p);
      }

      if (pieces.Length > 1)
        RhinoApp.WriteLine("one input is named by {0} outputs, so a flat one-slot-per-input map cannot address them", pieces.Length);
      else
        RhinoApp.WriteLine("not reproduced");

      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
