// Verification of RH-74782.

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;

  // -------------------------------------------------------------------------
  // Each result names the inputs it came from and the cutters that reached it;
  // an input named by no result was consumed.
  // -------------------------------------------------------------------------
  [CommandStyle(Style.Hidden)]
  public class TestBillBrepBooleanDemo : Command
  {
    public override string EnglishName => "TestBrepBooleanDemo";

    /// <summary>
    /// Prints, per Difference result, which inputs and cutters it came from, then lists inputs no
    /// result names, then compares the older wrapper and a union on separate inputs.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      double tol = doc.ModelAbsoluteTolerance;

      // Three inputs chosen for three outcomes: one away from every cutter, one partly overlapped,
      // one lying wholly inside a cutter.
      var first = new[]
      {
        Rh74782.MakeBox( 0.0,  2.0, 0, 2, 0, 2),
        Rh74782.MakeBox(10.0, 12.0, 0, 2, 0, 2),
        Rh74782.MakeBox(20.0, 21.0, 0.5, 1.5, 0.5, 1.5),
      };
      string[] names = { "Untouched", "Notched", "Swallowed" };
      Color[] colors = { Color.SeaGreen, Color.SteelBlue, Color.Firebrick };

      var cutters = new[]
      {
        Rh74782.MakeBox(11.0, 15.0, -1, 1, -1, 1),  // straddles the corner of 'Notched'
        Rh74782.MakeBox(19.0, 22.0, 0, 2, 0, 2),    // contains all of 'Swallowed'
      };

      RhinoApp.WriteLine(new string('=', 70));
      RhinoApp.WriteLine("RH-74782  BrepBoolean.Difference");
      RhinoApp.WriteLine(new string('=', 70));

      // Results carry index arrays into 'first' and 'cutters', so names[i] and colors[i] below
      // must stay in the same order and length as 'first'.
      BrepBooleanResults r = BrepBoolean.Difference(first, cutters, tol, true, false, true);

      RhinoApp.WriteLine($"Succeeded={r.Succeeded}  RaisedTolerance={r.RaisedTolerance}  " +
        $"results={r.Results.Length}  failures={r.Failures.Length}");
      RhinoApp.WriteLine("");

      // One line per result: which input named it, and by which cutter.
      foreach (BrepBooleanResult result in r.Results)
      {
        // FirstSetIndices can hold more than one index, hence the join rather than a single
        // lookup.
        string fromInput = string.Join("+", result.FirstSetIndices.Select(i => names[i]));
        // An empty SecondSetIndices means the input came through without any cutter reaching it.
        string byCutter = result.SecondSetIndices.Length == 0
          ? "no cutter reached it"
          : "cut by cutter " + string.Join(",", result.SecondSetIndices);

        RhinoApp.WriteLine($"  {result.Outcome,-9}  {fromInput,-12}  {byCutter}");
      }

      // An input with no result at all.
      var claimed = new HashSet<int>(r.Results.SelectMany(res => res.FirstSetIndices));
      int[] consumed = Enumerable.Range(0, first.Length).Where(i => !claimed.Contains(i)).ToArray();

      RhinoApp.WriteLine("");
      foreach (int i in consumed)
        RhinoApp.WriteLine($"  consumed   {names[i]}  (named by no result)");

      // --- The old wrapper, on the same inputs -------------------------------
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("Brep.CreateBooleanDifference, same inputs:");

      // The older call returns a bare array, or null, with no link from output to input.
      Brep[] legacyResults = Brep.CreateBooleanDifference(first, cutters, tol);
      RhinoApp.WriteLine($"  {(legacyResults == null ? "null" : $"{legacyResults.Length} Breps")} - " +
        "and no way to say which input each came from, or whether 'Swallowed' was consumed or simply missing.");

      // --- Add the survivors with their inputs' names and colours ------------
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("Adding results to the document with their inputs' names and colours...");

      int added = 0;
      foreach (BrepBooleanResult result in r.Results)
      {
        // A result without a Brep or without a source input has nothing to add and no name or
        // colour to take.
        if (result.Brep == null || result.FirstSetIndices.Length == 0)
          continue;

        var attributes = new ObjectAttributes
        {
          Name = string.Join("+", result.FirstSetIndices.Select(i => names[i]))
                  + $" ({result.Outcome})",
          ObjectColor = colors[result.FirstSetIndices[0]],
          ColorSource = ObjectColorSource.ColorFromObject,
        };

        // AddBrep returns Guid.Empty when the add fails, so only real adds are counted.
        if (doc.Objects.AddBrep(result.Brep, attributes) != Guid.Empty)
          added++;
      }

      RhinoApp.WriteLine($"  added {added}");

      // --- Same question for union, which takes one set of inputs ------------
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine(new string('=', 70));
      RhinoApp.WriteLine("RH-74782  BrepBoolean.Union");
      RhinoApp.WriteLine(new string('=', 70));

      var overlapping = new[]
      {
        Rh74782.MakeBox( 0.0,  2.0, 10, 12, 0, 2),
        Rh74782.MakeBox( 1.0,  3.0, 10, 12, 0, 2),  // overlaps the first
        Rh74782.MakeBox(20.0, 22.0, 10, 12, 0, 2),  // separate
      };

      // Inputs 0 and 1 overlap, so one result should list both; input 2 should stand alone.
      BrepBooleanResults u = BrepBoolean.Union(overlapping, tol, true, false, true);

      foreach (BrepBooleanResult result in u.Results)
        RhinoApp.WriteLine($"  {result.Outcome,-9}  built from input(s) {string.Join(",", result.FirstSetIndices)}" +
          $"{(result.FirstSetIndices.Length > 1 ? "  (merged)" : "")}");

      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("SecondSetIndices is always empty for a union, which takes one set of inputs.");

      doc.Views.Redraw();
      return Result.Success;
    }
  }

  // -------------------------------------------------------------------------
  // A union of separate Breps has to come back as separate Breps: the far
  // shell of a two-shell input must survive the union.
  // -------------------------------------------------------------------------
  [CommandStyle(Style.Hidden)]
  public class TestBillBooleanUnionDropsShell : Command
  {
    public override string EnglishName => "TestBooleanUnionDropsShell";

    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      // Append adds the second box as another shell of the same Brep rather than as a separate
      // object.
      Brep near = Rh74782.MakeBox(0, 1, 0, 1, 0, 1);
      near.Append(Rh74782.MakeBox(10, 11, 0, 1, 0, 1));  // a real second SHELL, 10 units away
      // Refreshes tolerances, bounding boxes and flags after Append changed the topology.
      near.SetTolerancesBoxesAndFlags();

      // Touches only the shell at the origin, so the far shell must come back unchanged.
      Brep overlap = Rh74782.MakeBox(0.5, 1.5, 0, 1, 0, 1);   // overlaps the near part only

      RhinoApp.WriteLine($"input:  valid={near.IsValid}  solid={near.IsSolid}  faces={near.Faces.Count}  " +
        $"bbox={near.GetBoundingBox(true)}");

      Brep[] merged = Brep.CreateBooleanUnion(new[] { near, overlap }, 0.001);

      if (merged == null)
      {
        RhinoApp.WriteLine("union returned null");
        return Result.Success;
      }

      RhinoApp.WriteLine($"result: {merged.Length} brep(s)");

      double farthest = 0;
      foreach (Brep b in merged)
      {
        BoundingBox bb = b.GetBoundingBox(true);
        RhinoApp.WriteLine($"        faces={b.Faces.Count}  bbox={bb}");
        // The far shell spans X 10 to 11; the overlapping part stops at X 1.5, so a maximum X
        // above 5 can only come from the far shell.
        farthest = Math.Max(farthest, bb.Max.X);
        doc.Objects.AddBrep(b);
      }

      RhinoApp.WriteLine(farthest > 5
        ? "far shell survived - the bug appears to be fixed"
        : "BUG: far shell was silently deleted");

      doc.Views.Redraw();
      return Result.Success;
    }
  }

  // -------------------------------------------------------------------------
  // Splitting one Brep gives MANY Breps, so there is no 1:1 path from an
  // output back to its input at all.
  // -------------------------------------------------------------------------
  [CommandStyle(Style.Hidden)]
  public class TestBillBooleanSplitManyOutputs : Command
  {
    public override string EnglishName => "TestBooleanSplitManyOutputs";

    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      // A long bar passing clean through a short cutter: the result is more
      // than one piece.
      Brep bar = Rh74782.MakeBox(0, 10, 0, 1, 0, 1);
      // The cutter spans X 4 to 6 and is larger than the bar in Y and Z, so it cuts the bar
      // through, leaving the pieces on either side of it.
      Brep cutter = Rh74782.MakeBox(4.0, 6.0, -1, 2, -1, 2);

      Brep[] split = Brep.CreateBooleanSplit(bar, cutter, 0.001);

      if (split == null)
      {
        RhinoApp.WriteLine("CreateBooleanSplit returned null");
        return Result.Success;
      }

      // 1 input -> N outputs is the case a one-index-per-input rule cannot describe.
      RhinoApp.WriteLine($"1 input bar -> {split.Length} output brep(s)");

      foreach (Brep b in split)
      {
        RhinoApp.WriteLine($"        bbox={b.GetBoundingBox(true)}");
        doc.Objects.AddBrep(b);
      }

      // More than one output from a single input is the case this command sets out to show.
      RhinoApp.WriteLine(split.Length > 1
        ? $"one input is named by {split.Length} outputs, so a flat one-slot-per-input " +
          $"map cannot address them"
        : "not reproduced");

      doc.Views.Redraw();
      return Result.Success;
    }
  }
