/*
 * Runs a batch check of the GlobalEdgeContinuity view model over every .3dm file in a folder and
 * writes the findings to a set of text files. RunCommand asks for the folder and the results path,
 * then calls EvaluateModel once per model and records how long each model took. EvaluateModel
 * opens the model headless, records invalid geometry in s_invalid, and lists the evaluation dots
 * from a full refresh. It then runs a partial refresh and sends the difference between the two dot
 * sets to s_partial. Because both static builders are shared across models, they are cleared once
 * at the start of each run and written out only at the end.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Commands.Commands.GlobalEdgeContinuity;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestGECCorpusCommand : Command
  {
    /// <summary>
    /// Per-run accumulators filled by EvaluateModel: invalid-geometry lines and full-versus-partial
    /// refresh diffs. They are static because EvaluateModel is static, and they are emptied in
    /// RunCommand before the model loop.
    /// </summary>
    static readonly StringBuilder s_invalid = new StringBuilder();
    static readonly StringBuilder s_partial = new StringBuilder();

    public override string EnglishName
    {
      get { return "TestGECCorpus"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var fileSource = new GetString();
      fileSource.SetCommandPrompt("Model folder");
      if (fileSource.Get() != GetResult.String)
      {
        return Result.Cancel;
      }
      // Surrounding quotes are stripped so that a path pasted with quotes still works in
      // Directory.GetFiles.
      var folder = fileSource.StringResult().Trim().Trim('"');

      var outFile = Path.Combine(Path.GetTempPath(), "TestGECCorpus.txt");
      fileSource = new GetString();
      fileSource.SetCommandPrompt("Results file");
      fileSource.SetDefaultString(outFile);
      // AcceptNothing lets Enter keep the temp-folder default. Only Cancel aborts, and a blank or
      // whitespace answer also keeps the default.
      fileSource.AcceptNothing(true);
      var outFileRc = fileSource.Get();
      if (outFileRc == GetResult.Cancel)
      {
        return Result.Cancel;
      }
      if (outFileRc == GetResult.String && !string.IsNullOrWhiteSpace(fileSource.StringResult()))
      {
        outFile = fileSource.StringResult().Trim().Trim('"');
      }

      var results = new StringBuilder();
      var timing = new StringBuilder();
      // Clearing here keeps a second run from appending to the previous run's invalid and partial
      // reports.
      s_invalid.Clear();
      s_partial.Clear();
      // Files are sorted case-insensitively by path so the results and timing files list the
      // models in a stable order between runs.
      foreach (var file in Directory.GetFiles(folder, "*.3dm").OrderBy(f => f, StringComparer.OrdinalIgnoreCase))
      {
        var watch = Stopwatch.StartNew();
        RhinoApp.WriteLine("TestGECCorpus model: " + Path.GetFileName(file));
        try
        {
          results.Append(EvaluateModel(file));
        }
        catch (Exception exception)
        {
          // A failure in one model is logged as its own section and the loop moves on. The timing
          // line below is still written for that model.
          results.AppendLine("## " + Path.GetFileName(file) + ": exception " + exception.GetType().Name + ": " + exception.Message);
        }
        timing.AppendLine(string.Format(CultureInfo.InvariantCulture, "{0}: {1} ms", Path.GetFileName(file), watch.ElapsedMilliseconds));
      }
      File.WriteAllText(outFile, results.ToString());
      // The extra outputs sit beside the results file. For example, TestGECCorpus.txt gives
      // TestGECCorpus.timing.txt, .invalid.txt, .partial.txt and .history.txt.
      File.WriteAllText(Path.ChangeExtension(outFile, ".timing.txt"), timing.ToString());
      File.WriteAllText(Path.ChangeExtension(outFile, ".invalid.txt"), s_invalid.ToString());
      File.WriteAllText(Path.ChangeExtension(outFile, ".partial.txt"), s_partial.ToString());
      File.WriteAllText(Path.ChangeExtension(outFile, ".history.txt"), RhinoApp.CommandHistoryWindowText);
      RhinoApp.WriteLine("GEC corpus results written to " + outFile);
      return Result.Success;
    }

    static string EvaluateModel(string file)
    {
      var builder = new StringBuilder();
      using (var doc = RhinoDoc.OpenHeadless(file))
      {
        // A file that cannot be opened still produces a header line, so the results file has one
        // section per model.
        if (doc == null)
        {
          return "## " + Path.GetFileName(file) + ": could not open" + Environment.NewLine;
        }
        // Normal and locked objects are enumerated but hidden ones are not, and only Breps, SubDs
        // and extrusions are taken.
        var settings = new ObjectEnumeratorSettings
        {
          NormalObjects = true,
          LockedObjects = true,
          HiddenObjects = false,
          ObjectTypeFilter = ObjectType.Brep | ObjectType.SubD | ObjectType.Extrusion
        };
        var objects = doc.Objects.GetObjectList(settings).ToList();
        var ids = objects.Select(o => o.Id).ToList();
        for (int i = 0; i < objects.Count; i++)
        {
          // Each object's index i here is the same index FaceName later prints as "o{i}", so
          // invalid-geometry lines can be matched to result lines.
          if (!objects[i].Geometry.IsValidWithLog(out string log))
          {
            s_invalid.AppendLine(string.Format("{0}: o{1} {2}: {3}", Path.GetFileName(file), i, objects[i].ObjectType, log.Trim().Replace(Environment.NewLine, " | ")));
          }
        }

        var vm = new GlobalEdgeContinuityViewModel(doc);
        // The view model is set to the shipped defaults before any object is added, so every model
        // is evaluated with the same settings.
        TestGECRegressionCommand.UseShippedDefaults(vm);
        foreach (var id in ids)
        {
          vm.Session.Guids.Add(id);
        }
        // The full refresh fills EvaluationDots, which the header count and the loop below read.
        vm.Session.RefreshData();

        builder.AppendLine(string.Format(CultureInfo.InvariantCulture, "## {0}: {1} objects, {2} results", Path.GetFileName(file), ids.Count, vm.EvaluationDots.Count));
        foreach (var dot in vm.EvaluationDots.OrderBy(d => d.id))
        {
          var names = string.Join(" ", dot.Surfaces.Select(f => FaceName(vm, ids, f)));
          // Deviations are printed with the "R" round-trip format so small numeric changes show up
          // when result files are diffed. n is the number of samples behind the dot.
          builder.AppendLine(string.Format(CultureInfo.InvariantCulture, "{0} [{1}] at {2:F6},{3:F6},{4:F6} n={5} g0={6:R} g1={7:R} g2={8:R} kink={9}", dot.id, names, dot.Position.X, dot.Position.Y, dot.Position.Z, dot.Evaluation.Samples.Count, dot.MaxDist, dot.MaxAngle, dot.MaxRel, dot.HasKink));
        }
        var full = Snapshot(vm, ids);
        // The partial refresh covers both the selected ids and the ids the session added by
        // itself, so in principle it covers the same scope as the full refresh.
        vm.Session.PartialRefresh(new HashSet<Guid>(vm.Session.Guids.Concat(vm.Session.autoAddedIds)));
        // The profile's DMax is the distance within which a partial-refresh dot counts as the same
        // as a full-refresh dot.
        s_partial.Append(CompareSnapshots(Path.GetFileName(file), full, Snapshot(vm, ids), vm.CurrentProfile.DMax));
        return builder.ToString();
      }
    }

    /// <summary>
    /// Builds labels such as "o2f5", meaning face 5 of the third object in ids. A brep missing from
    /// BrepToGuid gives "o?f5", and a guid missing from ids gives "o-1f5", because List.IndexOf
    /// returns -1.
    /// </summary>
    static string FaceName(GlobalEdgeContinuityViewModel vm, List<Guid> ids, Rhino.Geometry.BrepFace f)
    {
      if (!vm.Session.BrepToGuid.TryGetValue(f.Brep, out Guid id))
      {
        return "o?f" + f.FaceIndex;
      }
      return string.Format("o{0}f{1}", ids.IndexOf(id), f.FaceIndex);
    }

    /// <summary>
    /// Reduces each dot to its face labels, sorted and joined with "|", plus its position. Sorting
    /// makes "o1f0|o0f3" and "o0f3|o1f0" compare equal, whatever order Surfaces has.
    /// </summary>
    static List<(string pair, Point3d position)> Snapshot(GlobalEdgeContinuityViewModel vm, List<Guid> ids)
    {
      return vm.EvaluationDots
        .Select(d => (string.Join("|", d.Surfaces.Select(f => FaceName(vm, ids, f)).OrderBy(n => n, StringComparer.Ordinal)), d.Position))
        .ToList();
    }

    /// <summary>
    /// Greedy one-to-one matching: each full entry takes the first unused partial entry with the
    /// same label whose position is within tolerance. For example, two full dots on "o0f1|o0f2"
    /// that lie near a single partial dot leave one "full only" line.
    /// </summary>
    static string CompareSnapshots(string model, List<(string pair, Point3d position)> full, List<(string pair, Point3d position)> partial, double tolerance)
    {
      var remaining = partial.ToList();
      var fullOnly = new List<string>();
      foreach (var item in full)
      {
        // A matched partial entry is removed from remaining, so it cannot be used by a second full
        // entry.
        int match = remaining.FindIndex(p => p.pair == item.pair && p.position.DistanceTo(item.position) <= tolerance);
        if (match >= 0)
        {
          remaining.RemoveAt(match);
        }
        else
        {
          fullOnly.Add(string.Format(CultureInfo.InvariantCulture, "[{0}] at {1:F4},{2:F4},{3:F4}", item.pair, item.position.X, item.position.Y, item.position.Z));
        }
      }
      // Any partial entry not consumed above has no counterpart in the full refresh.
      var partialOnly = remaining.Select(p => string.Format(CultureInfo.InvariantCulture, "[{0}] at {1:F4},{2:F4},{3:F4}", p.pair, p.position.X, p.position.Y, p.position.Z)).ToList();
      var builder = new StringBuilder();
      builder.AppendLine(string.Format("## {0}: {1} full, {2} partial, {3} only in full, {4} only in partial", model, full.Count, partial.Count, fullOnly.Count, partialOnly.Count));
      foreach (var item in fullOnly)
      {
        builder.AppendLine("  full only: " + item);
      }
      foreach (var item in partialOnly)
      {
        builder.AppendLine("  partial only: " + item);
      }
      return builder.ToString();
    }
  }
}
