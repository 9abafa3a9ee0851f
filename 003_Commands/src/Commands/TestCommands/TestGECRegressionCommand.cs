/*
 * Runs a fixed table of self-checks on the global edge continuity feature and reports each as PASS
 * or FAIL on the command line and in a text file. Each check is a static method that returns null
 * when it holds and a failure text otherwise; RunCommand calls them in table order and turns
 * exceptions into failures. Most checks build a headless document with small test geometry (two
 * kinked strips, unit squares, a box), evaluate it through GlobalEdgeContinuityViewModel, then
 * change settings, drag a surface with RefreshSurfaceWithFaces or swap in a data provider, and
 * compare the results. Others call ContinuityClassifier, DotNumbering, EdgePairFinder or the
 * profile JSON directly. Shared helpers build the geometry, find the shared edge and set the
 * default profile, and two stub providers stand in for an external data source.
 */
using Commands.Commands.GlobalEdgeContinuity;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace Commands.Commands.TestCommands
{
  /// <summary>
  /// Adding a check needs only a parameterless static method returning null or a failure text, plus
  /// an entry in the table inside RunCommand.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestGECRegressionCommand : Command
  {
    /// <summary>
    /// Two distinct result keys used by the numbering checks as two different edges, so those
    /// checks need no document or geometry.
    /// </summary>
    private static readonly ResultKey s_k1 = ResultKey.Of(Guid.Empty, 1, Guid.Empty, 2);
    private static readonly ResultKey s_k2 = ResultKey.Of(Guid.Empty, 3, Guid.Empty, 4);

    public override string EnglishName
    {
      get
      {
        return "TestGECRegression";
      }
    }

    /// <summary>
    /// Asks for a report path, runs every check in the table, and writes one line per check plus a
    /// summary both to the command line and to the file.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Default report location is a fixed file name in the user's temp folder.
      string path = Path.Combine(Path.GetTempPath(), "TestGECRegression.txt");
      GetString getString = new GetString();
      getString.SetCommandPrompt("Results file");
      getString.SetDefaultString(path);
      // With AcceptNothing, pressing Enter returns GetResult.Nothing, which leaves the default
      // path in place.
      getString.AcceptNothing(true);
      GetResult result = getString.Get();
      if (result == GetResult.Cancel)
        return Result.Cancel;
      // Only a non-blank string replaces the default; surrounding spaces and double quotes are
      // stripped, so a quoted path such as "C:\x\r.txt" becomes C:\x\r.txt.
      if (result == GetResult.String && !string.IsNullOrWhiteSpace(getString.StringResult()))
        path = getString.StringResult().Trim().Trim(new char[1]
        {
          '"'
        });
      (string Name, Func<string> Test)[] tests = new (string, Func<string>)[26]
      {
        ("ClosedEdgeOverlapSpan", new Func<string>(TestGECRegressionCommand.ClosedEdgeOverlapSpan)),
        ("AngleToleranceChangeReevaluates", new Func<string>(TestGECRegressionCommand.AngleToleranceChangeReevaluates)),
        ("DistanceToleranceChangeReevaluates", new Func<string>(TestGECRegressionCommand.DistanceToleranceChangeReevaluates)),
        ("RestoreDefaultsReevaluates", new Func<string>(TestGECRegressionCommand.RestoreDefaultsReevaluates)),
        ("AnalysisLeavesFacesUnchanged", new Func<string>(TestGECRegressionCommand.AnalysisLeavesFacesUnchanged)),
        ("DragKeepsOneResultPerEdge", new Func<string>(TestGECRegressionCommand.DragKeepsOneResultPerEdge)),
        ("G0PassesUpToTolerance", new Func<string>(TestGECRegressionCommand.G0PassesUpToTolerance)),
        ("ListedAndGraphedAgree", new Func<string>(TestGECRegressionCommand.ListedAndGraphedAgree)),
        ("MovedResultsKeepNumbers", new Func<string>(TestGECRegressionCommand.MovedResultsKeepNumbers)),
        ("MergeKeepsLowestNumber", new Func<string>(TestGECRegressionCommand.MergeKeepsLowestNumber)),
        ("ReturningEdgeGetsItsNumber", new Func<string>(TestGECRegressionCommand.ReturningEdgeGetsItsNumber)),
        ("NewEdgeDoesNotTakeVanishedNumber", new Func<string>(TestGECRegressionCommand.NewEdgeDoesNotTakeVanishedNumber)),
        ("MovedPolysurfaceKeepsNumbers", new Func<string>(TestGECRegressionCommand.MovedPolysurfaceKeepsNumbers)),
        ("SurroundingIncludesSubD", new Func<string>(TestGECRegressionCommand.SurroundingIncludesSubD)),
        ("FarObjectsAreNotNeighbours", new Func<string>(TestGECRegressionCommand.FarObjectsAreNotNeighbours)),
        ("PatchSourceUsesProvidedFacesAndSettings", new Func<string>(TestGECRegressionCommand.PatchSourceUsesProvidedFacesAndSettings)),
        ("SettingsRoundTrip", new Func<string>(TestGECRegressionCommand.SettingsRoundTrip)),
        ("EvaluationSettingsReevaluate", new Func<string>(TestGECRegressionCommand.EvaluationSettingsReevaluate)),
        ("DragStepUpdatesGridOnce", new Func<string>(TestGECRegressionCommand.DragStepUpdatesGridOnce)),
        ("DragStepKeepsGridRows", new Func<string>(TestGECRegressionCommand.DragStepKeepsGridRows)),
        ("DragStepUsesNearbyFacesOnly", new Func<string>(TestGECRegressionCommand.DragStepUsesNearbyFacesOnly)),
        ("UpdateDuringEvaluationIsNotLost", new Func<string>(TestGECRegressionCommand.UpdateDuringEvaluationIsNotLost)),
        ("DragKeepsSelectionOutOfRange", new Func<string>(TestGECRegressionCommand.DragKeepsSelectionOutOfRange)),
        ("PatchNumbersOwnResults", new Func<string>(TestGECRegressionCommand.PatchNumbersOwnResults)),
        ("CommandAddsPreselected", new Func<string>(TestGECRegressionCommand.CommandAddsPreselected)),
        ("CommandTurnsDisplayOn", new Func<string>(TestGECRegressionCommand.CommandTurnsDisplayOn))
      };
      // Collects the report text so the file is written once at the end.
      StringBuilder stringBuilder = new StringBuilder();
      int failed = 0;
      foreach ((string Name, Func<string> Test) in tests)
      {
        string failure;
        try
        {
          // A check signals success by returning null; any returned text, even an empty one,
          // counts as a failure.
          failure = Test();
        }
        catch (Exception ex)
        {
          // A throwing check is recorded as a failure with the exception type and message, and the
          // loop carries on with the next check.
          failure = "exception " + ex.GetType().Name + ": " + ex.Message;
        }
        if (failure != null)
          ++failed;
        string line = failure == null ? "PASS " + Name : "FAIL " + Name + ": " + failure;
        stringBuilder.AppendLine(line);
        RhinoApp.WriteLine(line);
      }
      // For example, 24 passes of 26 gives "24 of 26 GEC regression tests passed".
      string summary = string.Format("{0} of {1} GEC regression tests passed", tests.Length - failed, tests.Length);
      stringBuilder.AppendLine(summary);
      RhinoApp.WriteLine(summary);
      // WriteAllText replaces any existing file at the path with this run's report.
      File.WriteAllText(path, stringBuilder.ToString());
      // Success is returned whatever the number of failed checks; failures show only in the
      // report.
      return Result.Success;
    }

    /// <summary>
    /// Checks that EdgePairFinder.CombinedOverlapOnB joins touching intervals in either order and
    /// returns an increasing interval: [2,5] with [5,8] gives [2,8], and the reversed [5,2] alone
    /// gives [2,5]. Every mismatch is reported, not just the first.
    /// </summary>
    private static string ClosedEdgeOverlapSpan()
    {
      (Interval[] Intervals, Interval Expected)[] cases = new (Interval[], Interval)[3]
      {
        (new Interval[2]
        {
          new Interval(2.0, 5.0),
          new Interval(5.0, 8.0)
        }, new Interval(2.0, 8.0)),
        (new Interval[2]
        {
          new Interval(5.0, 8.0),
          new Interval(2.0, 5.0)
        }, new Interval(2.0, 8.0)),
        (new Interval[1]
        {
          new Interval(5.0, 2.0)
        }, new Interval(2.0, 5.0))
      };
      List<string> stringList = new List<string>();
      foreach ((Interval[] Intervals, Interval Expected) in cases)
      {
        Interval interval = EdgePairFinder.CombinedOverlapOnB(Intervals);
        // Ends are compared within 1e-12 rather than exactly, so tiny rounding in the combined
        // interval does not fail the case.
        if (Math.Abs(interval.T0 - Expected.T0) > 1E-12 || Math.Abs(interval.T1 - Expected.T1) > 1E-12)
          stringList.Add(string.Format("events {0} gave [{1}, {2}], expected [{3}, {4}]", string.Join(" ", Intervals.Select<Interval, string>(e => string.Format("[{0}, {1}]", e.T0, e.T1))), interval.T0, interval.T1, Expected.T0, Expected.T1));
      }
      return stringList.Count == 0 ? null : string.Join("; ", stringList);
    }

    /// <summary>
    /// Changing the G1 tolerance on a live model must give the same G2 deviation on the shared edge
    /// as a model evaluated from scratch with that tolerance.
    /// </summary>
    private static string AngleToleranceChangeReevaluates()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        // The callback sets ATol on the current profile before the first RefreshData, so the
        // initial evaluation already uses 0.2.
        GlobalEdgeContinuityViewModel vm = TestGECRegressionCommand.NewEvaluatedModel(doc, TestGECRegressionCommand.KinkedStrips(1.0), p => p.ATol = 0.2);
        double before = TestGECRegressionCommand.SharedEdgeMaxRel(vm);
        vm.ATol = 2.0;
        double after = TestGECRegressionCommand.SharedEdgeMaxRel(vm);
        // A second headless document keeps the fresh evaluation apart from the objects and session
        // of the edited model.
        using (RhinoDoc freshDoc = RhinoDoc.CreateHeadless(null))
        {
          double fresh = TestGECRegressionCommand.SharedEdgeMaxRel(TestGECRegressionCommand.NewEvaluatedModel(freshDoc, TestGECRegressionCommand.KinkedStrips(1.0), p => p.ATol = 2.0));
          if (double.IsNaN(before) || double.IsNaN(after) || double.IsNaN(fresh))
            return "no evaluation on the shared edge";
          // If a 0.2 and a 2.0 tolerance give G2 deviations less than 0.1 apart, the geometry
          // cannot show whether re-evaluation happened, so the check fails with that reason
          // instead of passing.
          if (Math.Abs(fresh - before) < 0.1)
            return string.Format("test geometry does not depend on the G1 tolerance (G2 deviation {0} at 0.2, {1} at 2)", before, fresh);
          // Passes when the re-evaluated value matches the fresh value within 1e-9.
          return Math.Abs(after - fresh) <= 1E-09 ? null : string.Format("after changing the G1 tolerance the G2 deviation is {0}; a fresh evaluation gives {1}", after, fresh);
        }
      }
    }

    /// <summary>
    /// Setting DTol on the view model must replace every evaluation result; a dot still found in
    /// the old list counts as not re-evaluated.
    /// </summary>
    private static string DistanceToleranceChangeReevaluates()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        GlobalEdgeContinuityViewModel vm = TestGECRegressionCommand.NewEvaluatedModel(doc, TestGECRegressionCommand.KinkedStrips(1.0), null);
        // Copies the dots into a new list so the snapshot is unaffected when the view model
        // replaces its collection.
        List<EvalDot> dotsBefore = vm.EvaluationDots.ToList<EvalDot>();
        if (dotsBefore.Count == 0)
          return "no evaluation results";
        vm.DTol = 0.002;
        if (vm.EvaluationDots.Count == 0)
          return "no evaluation results after changing the G0 tolerance";
        // Contains uses the dots' own equality, so any dot from before that is still present fails
        // the check.
        return vm.EvaluationDots.Any<EvalDot>(d => dotsBefore.Contains(d)) ? "results were not re-evaluated after changing the G0 tolerance" : null;
      }
    }

    /// <summary>
    /// Same comparison as the G1 tolerance check, but the change is ResetProfileToDefault after
    /// evaluating with ATol 2.0, and the reference is a fresh model on default settings.
    /// </summary>
    private static string RestoreDefaultsReevaluates()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        GlobalEdgeContinuityViewModel vm = TestGECRegressionCommand.NewEvaluatedModel(doc, TestGECRegressionCommand.KinkedStrips(1.0), p => p.ATol = 2.0);
        double before = TestGECRegressionCommand.SharedEdgeMaxRel(vm);
        vm.ResetProfileToDefault();
        double after = TestGECRegressionCommand.SharedEdgeMaxRel(vm);
        using (RhinoDoc freshDoc = RhinoDoc.CreateHeadless(null))
        {
          double fresh = TestGECRegressionCommand.SharedEdgeMaxRel(TestGECRegressionCommand.NewEvaluatedModel(freshDoc, TestGECRegressionCommand.KinkedStrips(1.0), null));
          if (double.IsNaN(before) || double.IsNaN(after) || double.IsNaN(fresh))
            return "no evaluation on the shared edge";
          if (Math.Abs(fresh - before) < 0.1)
            return string.Format("test geometry does not depend on the G1 tolerance (G2 deviation {0} at 2, {1} at default)", before, fresh);
          return Math.Abs(after - fresh) <= 1E-09 ? null : string.Format("after Restore Defaults the G2 deviation is {0}; a fresh evaluation gives {1}", after, fresh);
        }
      }
    }

    /// <summary>
    /// Runs GecAnalyzer on one strip's face against the other strip's faces without any document,
    /// then requires that no user strings were left on any face of either strip.
    /// </summary>
    private static string AnalysisLeavesFacesUnchanged()
    {
      Brep[] surfaces = TestGECRegressionCommand.KinkedStrips(1.0);
      List<EdgeEvaluation> results = new List<EdgeEvaluation>();
      // Analyzes with the default profile and a 0.001 argument; results go into the supplied list,
      // which must come back non-empty for the later check to mean anything.
      new GecAnalyzer(EvaluationSettingsProfile.Default, 0.001, null).Analyze(new List<BrepFace>(1)
      {
        surfaces[0].Faces[0]
      }, surfaces[1].Faces.ToList<BrepFace>(), results, null);
      if (results.Count == 0)
        return "no evaluation results";
      // Adds up the user-string counts over every face of both breps; any nonzero total fails.
      int userStrings = surfaces.Sum<Brep>(b => b.Faces.Sum<BrepFace>(f => f.GetUserStrings().Count));
      return userStrings != 0 ? string.Format("evaluation wrote {0} user strings onto the input faces", userStrings) : null;
    }

    /// <summary>
    /// Dragging the partner strip away from the shared edge and back must leave exactly one result
    /// on that edge, with a result on it selected throughout.
    /// </summary>
    private static string DragKeepsOneResultPerEdge()
    {
      using (RhinoDoc rhinoDoc = RhinoDoc.CreateHeadless(null))
      {
        Brep[] kinkedStrips = TestGECRegressionCommand.KinkedStrips(1.0);
        GlobalEdgeContinuityViewModel vm = TestGECRegressionCommand.NewEvaluatedModel(rhinoDoc, kinkedStrips, null);
        // Picks the strip lying at negative X, which is the mirrored strip and so the second brep
        // added.
        Guid edited = vm.Session.Guids.First<Guid>(g => rhinoDoc.Objects.FindId(g)?.Geometry is Brep brep && brep.GetBoundingBox(true).Min.X < -0.1);
        int resultsBefore = TestGECRegressionCommand.ResultsOnSharedEdge(vm);
        if (resultsBefore != 1)
          return string.Format("expected 1 result on the shared edge before dragging, found {0}", resultsBefore);
        EvalDot evalDot = vm.EvaluationDots.First<EvalDot>(d => TestGECRegressionCommand.IsOnSharedEdge(d.Position));
        // Selecting the shared-edge result first makes the drag run with a live selection on the
        // edge that disappears and comes back.
        vm.SetSelection(evalDot.id);
        Brep duplicateBrep = kinkedStrips[1].DuplicateBrep();
        // One unit up in Z moves the strip off the line x=0, z=1, so the edge is no longer shared.
        duplicateBrep.Translate(0.0, 0.0, 1.0);
        vm.Session.RefreshSurfaceWithFaces(edited, duplicateBrep.Faces.ToList<BrepFace>());
        Brep movedBack = kinkedStrips[1].DuplicateBrep();
        // This copy is shifted 0.2 along Y, so it touches the line again from y=0.2 to y=1;
        // IsOnSharedEdge ignores Y, so any result on that overlap counts.
        movedBack.Translate(0.0, 0.2, 0.0);
        vm.Session.RefreshSurfaceWithFaces(edited, movedBack.Faces.ToList<BrepFace>());
        int resultsAfter = TestGECRegressionCommand.ResultsOnSharedEdge(vm);
        return resultsAfter == 1 ? null : string.Format("{0} results on the shared edge after dragging its partner away and back", resultsAfter);
      }
    }

    /// <summary>
    /// A gap equal to the default G0 tolerance must still pass, and any larger gap must fail. With
    /// zero angle and curvature deviation and no kink, a gap of 0.001 is expected to rate G2, while
    /// 0.00101 and above rate None.
    /// </summary>
    private static string G0PassesUpToTolerance()
    {
      EvaluationSettingsProfile profile = EvaluationSettingsProfile.Default;
      (double gap, ContinuityType expected)[] cases = new (double, ContinuityType)[4]
      {
        (0.001, ContinuityType.G2),
        (0.00101, ContinuityType.None),
        (0.0015, ContinuityType.None),
        (0.002, ContinuityType.None)
      };
      List<string> stringList = new List<string>();
      foreach ((double gap, ContinuityType expected) in cases)
      {
        // Synthetic puts the gap in the last of three samples, with every other sample zero.
        ContinuityType level = ContinuityClassifier.Level(TestGECRegressionCommand.Synthetic(gap, 0.0, 0.0, false), profile);
        if (level != expected)
          stringList.Add(string.Format(CultureInfo.InvariantCulture, "gap {0} at G0 tolerance {1} gave {2}, expected {3}", gap, profile.DTol, level, expected));
      }
      return stringList.Count == 0 ? null : string.Join("; ", stringList);
    }

    /// <summary>
    /// Sweeps the classifier over every combination of dot mode, ShowGoodEdges, ShowFiltered, gap,
    /// angle, curvature deviation and kink: 3 × 2 × 2 × 13 × 8 × 5 × 2 = 12480 cases. Each case
    /// checks that the listed and graphed decisions agree with each other and with the mode's
    /// filter value.
    /// </summary>
    private static string ListedAndGraphedAgree()
    {
      double[] gaps = new double[13]
      {
        0.0,
        0.0005,
        0.00095,
        0.001,
        0.00104,
        0.0012,
        0.0015,
        0.00151,
        0.0016,
        0.01,
        0.0199,
        0.02,
        0.025
      };
      double[] angles = new double[8]
      {
        0.0,
        0.1,
        0.2,
        0.2004,
        0.3,
        19.9996,
        20.0,
        25.0
      };
      double[] rels = new double[5]
      {
        0.0,
        0.05,
        0.1,
        0.2,
        0.3
      };
      List<string> examples = new List<string>();
      // Counts every inconsistent case, while the examples list keeps only the first five for the
      // message.
      int cases = 0;
      foreach (ContinuityType dotMode in new ContinuityType[3]
      {
        ContinuityType.G0,
        ContinuityType.G1,
        ContinuityType.G2
      })
      {
        foreach (bool showGood in new bool[2]{ false, true })
        {
          foreach (bool showFiltered in new bool[2]{ false, true })
          {
            // A fresh default profile for each mode and flag combination keeps one combination's
            // settings from leaking into the next.
            EvaluationSettingsProfile profile = EvaluationSettingsProfile.Default;
            profile.DotMode = dotMode;
            profile.ShowGoodEdges = showGood;
            profile.ShowFiltered = showFiltered;
            foreach (double maxDist in gaps)
            {
              foreach (double maxAngle in angles)
              {
                foreach (double maxRel in rels)
                {
                  foreach (bool hasKink in new bool[2]{ false, true })
                  {
                    EdgeEvaluation edge = TestGECRegressionCommand.Synthetic(maxDist, maxAngle, maxRel, hasKink);
                    // The level is classified first and then mapped through DisplayLevel for the
                    // current dot mode; both IsListed and HasGraph receive that same display
                    // level.
                    ContinuityType displayLevel = ContinuityClassifier.DisplayLevel(ContinuityClassifier.Level(edge, profile), dotMode);
                    bool listed = ContinuityClassifier.IsListed(edge, displayLevel, profile);
                    bool graphed = ContinuityClassifier.HasGraph(edge, displayLevel, profile);
                    bool withinFilter;
                    // Each mode is filtered by its own maximum: gap against DMax for G0, angle
                    // against AMax for G1, curvature deviation against CRMax otherwise.
                    switch (dotMode)
                    {
                      case ContinuityType.G0:
                        withinFilter = maxDist <= profile.DMax;
                        break;
                      case ContinuityType.G1:
                        withinFilter = maxAngle <= profile.AMax;
                        break;
                      default:
                        withinFilter = maxRel <= profile.CRMax;
                        break;
                    }
                    string problem = null;
                    // Rules in order: a graph needs a list entry, a graph needs a value within the
                    // filter, and a listed result one step below the mode and within the filter
                    // needs a graph.
                    if (graphed && !listed)
                      problem = "graph but not listed";
                    else if (graphed && !withinFilter)
                      problem = "graph beyond the filter value";
                    else if (listed && (int) displayLevel == (int) dotMode - 1 & withinFilter && !graphed)
                      problem = "listed as failing but no graph";
                    if (problem != null)
                    {
                      if (cases++ < 5)
                        examples.Add(string.Format(CultureInfo.InvariantCulture, "{0} (mode {1}, good {2}, filtered {3}, gap {4}, angle {5}, rel {6}, kink {7})", problem, dotMode, showGood, showFiltered, maxDist, maxAngle, maxRel, hasKink));
                    }
                  }
                }
              }
            }
          }
        }
      }
      return cases == 0 ? null : string.Format("{0} cases, e.g. {1}", cases, string.Join("; ", examples));
    }

    /// <summary>
    /// Compares element by element and in order, so the same numbers in another order also fail.
    /// </summary>
    private static string Expect(List<int> got, params int[] expected)
    {
      return !got.SequenceEqual<int>(expected) ? string.Format("got [{0}], expected [{1}]", string.Join<int>(", ", got), string.Join<int>(", ", expected)) : null;
    }

    /// <summary>
    /// Numbers follow the key, not the nearest old position: k1 moves from x=0 to x=1.2, which is
    /// 0.2 from k2's old spot and 1.2 from its own, yet it must keep 0 while k2 keeps 1.
    /// </summary>
    private static string MovedResultsKeepNumbers()
    {
      List<(ResultKey, Point3d)> moved = new List<(ResultKey, Point3d)>(2) { (s_k1, new Point3d(1.2, 0.0, 0.0)), (s_k2, new Point3d(2.2, 0.0, 0.0)) };
      List<DotNumbering.Numbered> previous = new List<DotNumbering.Numbered>(2) { new DotNumbering.Numbered(s_k1, new Point3d(0.0, 0.0, 0.0), 0), new DotNumbering.Numbered(s_k2, new Point3d(1.0, 0.0, 0.0), 1) };
      return TestGECRegressionCommand.Expect(new DotNumbering().Assign(moved, previous, new List<int>()), 0, 1);
    }

    /// <summary>
    /// Two earlier results with the same key, numbered 5 and 40, merge into one. The current
    /// position 0.9 is 0.1 from the one numbered 40 and 0.9 from the one numbered 5, yet the lowest
    /// number, 5, must win.
    /// </summary>
    private static string MergeKeepsLowestNumber()
    {
      List<(ResultKey, Point3d)> current = new List<(ResultKey, Point3d)>(1) { (s_k1, new Point3d(0.9, 0.0, 0.0)) };
      List<DotNumbering.Numbered> previous = new List<DotNumbering.Numbered>(2) { new DotNumbering.Numbered(s_k1, new Point3d(0.0, 0.0, 0.0), 5), new DotNumbering.Numbered(s_k1, new Point3d(1.0, 0.0, 0.0), 40) };
      List<int> taken = new List<int>(2) { 0, 1 };
      return TestGECRegressionCommand.Expect(new DotNumbering().Assign(current, previous, taken), 5);
    }

    private static string ReturningEdgeGetsItsNumber()
    {
      DotNumbering dotNumbering = new DotNumbering();
      // This first call has k1 vanish; the same DotNumbering instance is reused below, so it must
      // remember k1's number between calls.
      dotNumbering.Assign(new List<(ResultKey, Point3d)>(), new List<DotNumbering.Numbered>(1)
      {
        new DotNumbering.Numbered(s_k1, new Point3d(0.0, 0.0, 0.0), 0)
      }, new List<int>(1) { 1 });
      List<(ResultKey, Point3d)> current = new List<(ResultKey, Point3d)>(1) { (s_k1, new Point3d(0.0, 0.0, 0.0)) };
      List<DotNumbering.Numbered> previous = new List<DotNumbering.Numbered>();
      List<int> taken = new List<int>(1) { 1 };
      // k1 reappears with no previous results passed in, and must get back 0 rather than a new
      // number.
      return TestGECRegressionCommand.Expect(dotNumbering.Assign(current, previous, taken), 0);
    }

    /// <summary>
    /// k1 held 0 and vanished, and 1 is taken, so the new key k2 must skip both and receive 2.
    /// </summary>
    private static string NewEdgeDoesNotTakeVanishedNumber()
    {
      List<(ResultKey, Point3d)> current = new List<(ResultKey, Point3d)>(1) { (s_k2, new Point3d(0.0, 0.0, 0.0)) };
      List<DotNumbering.Numbered> previous = new List<DotNumbering.Numbered>(1) { new DotNumbering.Numbered(s_k1, new Point3d(0.0, 0.0, 0.0), 0) };
      List<int> taken = new List<int>(1) { 1 };
      return TestGECRegressionCommand.Expect(new DotNumbering().Assign(current, previous, taken), 2);
    }

    /// <summary>
    /// Moving a whole box must keep every one of its 12 edge results under the same key and number
    /// after a partial refresh.
    /// </summary>
    private static string MovedPolysurfaceKeepsNumbers()
    {
      using (RhinoDoc rhinoDoc = RhinoDoc.CreateHeadless(null))
      {
        Brep box = Brep.CreateFromBox(new BoundingBox(0.0, 0.0, 0.0, 1.0, 1.0, 1.0));
        GlobalEdgeContinuityViewModel vm = TestGECRegressionCommand.NewEvaluatedModel(rhinoDoc, new Brep[] { box }, null);
        Guid boxId = vm.Session.Guids.First<Guid>();
        // ToDictionary throws if two dots share a key, and the runner then reports that exception
        // as the failure.
        Dictionary<ResultKey, int> before = vm.EvaluationDots.ToDictionary<EvalDot, ResultKey, int>(d => d.Key, d => d.id);
        if (before.Count != 12)
          return string.Format("expected 12 joined edges, found {0}", before.Count);
        // Translates the document object by 10 along X; the view model sees the move only through
        // the PartialRefresh call that follows.
        rhinoDoc.Objects.Transform(boxId, Transform.Translation(10.0, 0.0, 0.0), true);
        // Only the box's id is refreshed, so this exercises the partial path rather than a full
        // RefreshData.
        vm.Session.PartialRefresh(new HashSet<Guid>()
        {
          boxId
        });
        // A dot counts as changed if its key is new or its number differs from the one recorded
        // before the move.
        int changed = vm.EvaluationDots.Count<EvalDot>(d =>
        {
          int number;
          return !before.TryGetValue(d.Key, out number) || number != d.id;
        });
        string str;
        if (changed != 0 || vm.EvaluationDots.Count != 12)
          str = string.Format("{0} of {1} edges got another number after the move", changed, vm.EvaluationDots.Count);
        else
          str = null;
        return str;
      }
    }

    /// <summary>
    /// A flat unit-high square in the XY plane spanning x0 to x1 and y 0 to 1, so squares built
    /// with touching ranges share an edge.
    /// </summary>
    private static Brep Square(double x0, double x1)
    {
      return Brep.CreateFromCornerPoints(new Point3d(x0, 0.0, 0.0), new Point3d(x1, 0.0, 0.0), new Point3d(x1, 1.0, 0.0), new Point3d(x0, 1.0, 0.0), 0.001);
    }

    /// <summary>
    /// Evaluating a single selected surface must pull in a SubD that touches it as an automatically
    /// added neighbour.
    /// </summary>
    private static string SurroundingIncludesSubD()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        Guid guid = doc.Objects.AddBrep(TestGECRegressionCommand.Square(0.0, 1.0));
        // A one-face mesh centred at (1.5, 0.5) spans x 1 to 2 and y 0 to 1, so the SubD made from
        // it meets the square along x=1.
        Mesh mesh = Mesh.CreateFromPlane(new Plane(new Point3d(1.5, 0.5, 0.0), Vector3d.ZAxis), new Interval(-0.5, 0.5), new Interval(-0.5, 0.5), 1, 1);
        Guid subD = doc.Objects.AddSubD(SubD.CreateFromMesh(mesh));
        GlobalEdgeContinuityViewModel continuityViewModel = new GlobalEdgeContinuityViewModel(doc);
        TestGECRegressionCommand.UseDefaultSettings(continuityViewModel);
        continuityViewModel.Session.GetData(new List<Guid>(1)
        {
          guid
        });
        return continuityViewModel.Session.autoAddedIds.Contains(subD) ? null : "the SubD next to the selected surface is not a neighbour";
      }
    }

    /// <summary>
    /// Neighbour search must add the square touching at x=1 and leave out the one 100 units away.
    /// </summary>
    private static string FarObjectsAreNotNeighbours()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        Guid selected = doc.Objects.AddBrep(TestGECRegressionCommand.Square(0.0, 1.0));
        Guid adjacent = doc.Objects.AddBrep(TestGECRegressionCommand.Square(1.0, 2.0));
        Guid far = doc.Objects.AddBrep(TestGECRegressionCommand.Square(100.0, 101.0));
        GlobalEdgeContinuityViewModel continuityViewModel = new GlobalEdgeContinuityViewModel(doc);
        TestGECRegressionCommand.UseDefaultSettings(continuityViewModel);
        continuityViewModel.Session.GetData(new List<Guid>(1)
        {
          selected
        });
        if (!continuityViewModel.Session.autoAddedIds.Contains(adjacent))
          return "the adjacent surface is not a neighbour";
        return continuityViewModel.Session.autoAddedIds.Contains(far) ? "a surface 100 units away is a neighbour" : null;
      }
    }

    /// <summary>
    /// Running the command's input step with a preselected object must add that object to the
    /// session without dropping the surface already evaluated.
    /// </summary>
    private static string CommandAddsPreselected()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        Guid first = doc.Objects.AddBrep(TestGECRegressionCommand.Square(0.0, 1.0));
        // The touching square gives GetData a neighbour to pick up; its id is not checked.
        doc.Objects.AddBrep(TestGECRegressionCommand.Square(1.0, 2.0));
        Guid preselected = doc.Objects.AddBrep(TestGECRegressionCommand.Square(100.0, 101.0));
        GlobalEdgeContinuityViewModel viewModel = new GlobalEdgeContinuityViewModel(doc);
        TestGECRegressionCommand.UseDefaultSettings(viewModel);
        viewModel.Session.GetData(new List<Guid>(1)
        {
          first
        });
        if (!viewModel.Session.Guids.Contains(first))
          return "the first surface is not evaluated";
        doc.Objects.Select(preselected);
        // TakeInput is given the existing view model, so the preselected square must join the
        // surfaces already in its session.
        GlobalEdgeContinuityCommand.TakeInput(doc, viewModel, false);
        if (!viewModel.Session.Guids.Contains(preselected))
          return "the preselected surface is not added";
        return viewModel.Session.Guids.Contains(first) ? null : "the first surface was dropped";
      }
    }

    /// <summary>
    /// The command's input step must switch the display conduit back on when it was off.
    /// </summary>
    private static string CommandTurnsDisplayOn()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        GlobalEdgeContinuityViewModel viewModel = TestGECRegressionCommand.NewEvaluatedModel(doc, new Brep[] { TestGECRegressionCommand.Square(0.0, 1.0), TestGECRegressionCommand.Square(1.0, 2.0) }, null);
        viewModel.ConduitVisible = false;
        GlobalEdgeContinuityCommand.TakeInput(doc, viewModel, false);
        return viewModel.ConduitVisible ? null : "the display stays off";
      }
    }

    /// <summary>
    /// A data provider must number its own results from 0, and removing it must bring back the
    /// user's results with their earlier numbers.
    /// </summary>
    private static string PatchNumbersOwnResults()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        GlobalEdgeContinuityViewModel vm = TestGECRegressionCommand.NewEvaluatedModel(doc, new Brep[] { TestGECRegressionCommand.Square(0.0, 1.0), TestGECRegressionCommand.Square(1.0, 2.0), TestGECRegressionCommand.Square(2.0, 3.0) }, null);
        Dictionary<ResultKey, int> user = vm.EvaluationDots.ToDictionary<EvalDot, ResultKey, int>(d => d.Key, d => d.id);
        if (user.Count == 0)
          return "no results for the user's surfaces";
        List<string> stringList = new List<string>();
        Brep[] kinkedStrips = TestGECRegressionCommand.KinkedStrips(1.0);
        // Assigning DataProvider switches the view model to the provider's strips and profile; the
        // user's three squares stay in the session.
        vm.DataProvider = new TestGECRegressionCommand.TestProvider(kinkedStrips[0], new List<Brep>(1)
        {
          kinkedStrips[1]
        }, EvaluationSettingsProfile.Default);
        if (vm.EvaluationDots.Count == 0)
          stringList.Add("no results for Patch");
        else if (vm.EvaluationDots.Min<EvalDot>(d => d.id) != 0)
          stringList.Add(string.Format("Patch's numbers start at {0}", vm.EvaluationDots.Min<EvalDot>(d => d.id)));
        // Setting the provider back to null returns to the user's surfaces.
        vm.DataProvider = null;
        int changed = vm.EvaluationDots.Count<EvalDot>(d =>
        {
          int number;
          return !user.TryGetValue(d.Key, out number) || number != d.id;
        });
        // Fails if the count differs from before or any result changed key or number; the message
        // lists the current numbers in ascending order.
        if (vm.EvaluationDots.Count != user.Count || changed > 0)
          stringList.Add(string.Format("after Patch {0} of {1} user results have another number (numbers {2})", changed, vm.EvaluationDots.Count, string.Join<int>(",", vm.EvaluationDots.Select<EvalDot, int>(d => d.id).OrderBy<int, int>(n => n))));
        return stringList.Count == 0 ? null : string.Join("; ", stringList);
      }
    }

    /// <summary>
    /// While a provider is attached, the view model must use the provider's profile and faces, lock
    /// object editing and the tolerance the provider locks; removing the provider must restore all
    /// of these.
    /// </summary>
    private static string PatchSourceUsesProvidedFacesAndSettings()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        GlobalEdgeContinuityViewModel continuityViewModel = new GlobalEdgeContinuityViewModel(doc);
        TestGECRegressionCommand.UseDefaultSettings(continuityViewModel);
        // Keeps the user's profile so the restore after removing the provider can be compared
        // against it.
        EvaluationSettingsProfile currentProfile = continuityViewModel.CurrentProfile;
        Brep[] kinkedStrips = TestGECRegressionCommand.KinkedStrips(1.0);
        EvaluationSettingsProfile profile = EvaluationSettingsProfile.Default;
        profile.Name = "Patch";
        continuityViewModel.DataProvider = new TestGECRegressionCommand.TestProvider(kinkedStrips[0], new List<Brep>(1)
        {
          kinkedStrips[1]
        }, profile);
        List<string> stringList = new List<string>();
        // Compared with !=, so the view model must hold the provider's profile as given, not an
        // equal copy.
        if (continuityViewModel.CurrentProfile != profile)
          stringList.Add("Patch's settings are not used");
        if (continuityViewModel.CanAddObjects() || continuityViewModel.CanRemoveObjects() || continuityViewModel.CanRemoveAllObjects() || continuityViewModel.CanRestoreDefaults)
          stringList.Add("objects can be edited");
        // TestProvider refuses edits to DTol only, so the view model must pass that refusal
        // through CanEdit.
        if (continuityViewModel.CanEdit("DTol"))
          stringList.Add("a tolerance Patch locks can be edited");
        // The provider's two strips share the edge at (0, 0.5, 1), so a missing result there means
        // the provided faces were not evaluated.
        if (double.IsNaN(TestGECRegressionCommand.SharedEdgeMaxRel(continuityViewModel)))
          stringList.Add("no result on the shared edge");
        continuityViewModel.DataProvider = null;
        if (continuityViewModel.CurrentProfile != currentProfile)
          stringList.Add("the user's settings are not restored");
        if (!continuityViewModel.CanAddObjects() || !continuityViewModel.CanEdit("DTol"))
          stringList.Add("editing is not restored");
        return stringList.Count == 0 ? null : string.Join("; ", stringList);
      }
    }

    /// <summary>
    /// Each listed setting change must lead to a non-empty, fully replaced set of results, tested
    /// the same way as the G0 tolerance change.
    /// </summary>
    private static string EvaluationSettingsReevaluate()
    {
      (string Name, Action<GlobalEdgeContinuityViewModel> Change)[] changes = new (string, Action<GlobalEdgeContinuityViewModel>)[4]
      {
        ("Samples", new Action<GlobalEdgeContinuityViewModel>(vm => vm.Samples = 60)),
        ("DMax", new Action<GlobalEdgeContinuityViewModel>(vm => vm.DMax = 0.03)),
        ("CRTol", new Action<GlobalEdgeContinuityViewModel>(vm => vm.CRTol = 0.06)),
        ("FlatRadius", new Action<GlobalEdgeContinuityViewModel>(vm => vm.FlatRadius = 2000.0))
      };
      List<string> stringList = new List<string>();
      foreach ((string Name, Action<GlobalEdgeContinuityViewModel> Change) in changes)
      {
        // A new document and model for every change keeps one change from affecting the next.
        using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
        {
          GlobalEdgeContinuityViewModel vm = TestGECRegressionCommand.NewEvaluatedModel(doc, TestGECRegressionCommand.KinkedStrips(1.0), null);
          List<EvalDot> before = vm.EvaluationDots.ToList<EvalDot>();
          Change(vm);
          if (vm.EvaluationDots.Count == 0 || vm.EvaluationDots.Any<EvalDot>(d => before.Contains(d)))
            stringList.Add(Name);
        }
      }
      return stringList.Count == 0 ? null : "not re-evaluated after changing " + string.Join(", ", stringList);
    }

    /// <summary>
    /// Reads an old-style profile with a single GraphScale and writes then reads two profiles,
    /// checking order, names and values survive.
    /// </summary>
    private static string SettingsRoundTrip()
    {
      List<string> stringList = new List<string>();
      // The single GraphScale of 3.0 must be copied to all three per-level graph scales.
      List<EvaluationSettingsProfile> legacy = EvaluationSettingsProfile.FromJson("{\"Default\":{\"DTol\":0.002,\"GraphScale\":3.0}}");
      if (legacy.Count != 1 || legacy[0].DTol != 0.002)
        stringList.Add("legacy settings not read");
      else if (legacy[0].G0GraphScale != 3.0 || legacy[0].G1GraphScale != 3.0 || legacy[0].G2GraphScale != 3.0)
        stringList.Add("legacy GraphScale not applied to G0, G1 and G2");
      EvaluationSettingsProfile other = EvaluationSettingsProfile.Default;
      other.Name = "Other";
      // This profile keeps the name of EvaluationSettingsProfile.Default, which the check below
      // expects to be "Default".
      EvaluationSettingsProfile last = EvaluationSettingsProfile.Default;
      last.ATol = 0.5;
      last.G1GraphScale = 7.0;
      List<EvaluationSettingsProfile> loaded = EvaluationSettingsProfile.FromJson(EvaluationSettingsProfile.ToJson(new EvaluationSettingsProfile[] { other, last }));
      // The second profile must come back second, with its changed ATol and G1 scale and with an
      // unchanged G0 scale equal to 1.0.
      if (loaded.Count != 2 || loaded[1].Name != "Default" || loaded[1].ATol != 0.5 || loaded[1].G1GraphScale != 7.0 || loaded[1].G0GraphScale != 1.0)
        stringList.Add("saved settings did not load back with the user's last");
      return stringList.Count == 0 ? null : string.Join("; ", stringList);
    }

    /// <summary>
    /// One drag step with a selected result must deliver grid rows exactly once, and those rows
    /// must contain the selected edge.
    /// </summary>
    private static string DragStepUpdatesGridOnce()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        Brep[] kinkedStrips = TestGECRegressionCommand.KinkedStrips(1.0);
        GlobalEdgeContinuityViewModel vm = TestGECRegressionCommand.NewEvaluatedModel(doc, kinkedStrips, null);
        Guid edited = TestGECRegressionCommand.DraggedStrip(doc, vm);
        vm.SetSelection(vm.EvaluationDots.First<EvalDot>(d => TestGECRegressionCommand.IsOnSharedEdge(d.Position)).id);
        int updates = 0;
        int withoutSelection = 0;
        // Mirrors a grid that asks for new data whenever the selection changes; it is attached
        // after SetSelection, so the initial selection does not count.
        vm.PropertyChanged += (s, e) =>
        {
          if (!(e.PropertyName == "CurrentDotIndices"))
            return;
          vm.UpdateData();
        };
        // Counts each delivery of rows and those missing the selected id, then hands the rows back
        // to the view model as a grid would.
        vm.RowsReady = rows =>
        {
          ++updates;
          if (!rows.Any<EvalRow>(r => vm.CurrentDotIndices.Contains(r.Id)))
            ++withoutSelection;
          vm.ReplaceRows(rows);
        };
        Brep duplicateBrep = kinkedStrips[1].DuplicateBrep();
        duplicateBrep.Translate(0.0, 0.1, 0.0);
        vm.Session.RefreshSurfaceWithFaces(edited, duplicateBrep.Faces.ToList<BrepFace>());
        // Two deliveries would mean the selection handler caused a second update in the same step.
        return updates == 1 && withoutSelection == 0 ? null : string.Format("{0} grid updates in one drag step, {1} without the selected edge", updates, withoutSelection);
      }
    }

    /// <summary>
    /// A drag step that changes the angle on the shared edge must update the existing grid row in
    /// place, not replace it, and the row must show the new angle.
    /// </summary>
    private static string DragStepKeepsGridRows()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        Brep[] kinkedStrips = TestGECRegressionCommand.KinkedStrips(1.0);
        GlobalEdgeContinuityViewModel vm = TestGECRegressionCommand.NewEvaluatedModel(doc, kinkedStrips, null);
        Guid edited = TestGECRegressionCommand.DraggedStrip(doc, vm);
        // Finds the row whose dot lies on the shared edge; First throws if a row has no matching
        // dot, which the runner reports as a failure.
        EvalRow before = vm.data.FirstOrDefault<EvalRow>(r => TestGECRegressionCommand.IsOnSharedEdge(vm.EvaluationDots.First<EvalDot>(d => d.id == r.Id).Position));
        if (before == null)
          return "the shared edge is not listed";
        Brep duplicateBrep = kinkedStrips[1].DuplicateBrep();
        // Rotating 1° about the Y axis through (0, 0, 1) pivots on the shared edge, so it stays
        // shared while the kink grows.
        duplicateBrep.Rotate(RhinoMath.ToRadians(1.0), Vector3d.YAxis, new Point3d(0.0, 0.0, 1.0));
        vm.Session.RefreshSurfaceWithFaces(edited, duplicateBrep.Faces.ToList<BrepFace>());
        EvalRow after = vm.data.FirstOrDefault<EvalRow>(r => r.Id == before.Id);
        if (after == null)
          return "the shared edge is no longer listed";
        // Rows are compared by reference, so a new row with equal values still fails.
        if (before != after)
          return "the shared edge's row was replaced";
        EvalDot evalDot = vm.EvaluationDots.First<EvalDot>(d => d.id == after.Id);
        // Exact equality is required, since the row is expected to carry the result's own value.
        return after.Tan == evalDot.MaxAngle ? null : string.Format("the row shows angle {0}, the result is {1}", after.Tan, evalDot.MaxAngle);
      }
    }

    /// <summary>
    /// In a 6 × 6 grid of unit squares, a small move of one inner square must be evaluated against
    /// at most 8 faces, the cells around it, and must not change the number of results.
    /// </summary>
    private static string DragStepUsesNearbyFacesOnly()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        List<Brep> rawGeometry = new List<Brep>();
        for (int x = 0; x < 6; ++x)
        {
          for (int y = 0; y < 6; ++y)
            rawGeometry.Add(Brep.CreateFromCornerPoints(new Point3d((double) x, (double) y, 0.0), new Point3d((double) (x + 1), (double) y, 0.0), new Point3d((double) (x + 1), (double) (y + 1), 0.0), new Point3d((double) x, (double) (y + 1), 0.0), 0.001));
        }
        GlobalEdgeContinuityViewModel vm = TestGECRegressionCommand.NewEvaluatedModel(doc, rawGeometry, null);
        // Picks the square whose lower corner is at (3, 3), which has all eight neighbouring cells
        // present.
        Guid edited = vm.Session.Guids.First<Guid>(g => doc.Objects.FindId(g).Geometry.GetBoundingBox(true).Min.DistanceTo(new Point3d(3.0, 3.0, 0.0)) < 0.01);
        int count = vm.EvaluationDots.Count;
        Brep duplicateBrep = ((Brep) doc.Objects.FindId(edited).Geometry).DuplicateBrep();
        // The square is lifted only 0.0005 in Z; the check expects this to leave the result count
        // unchanged.
        duplicateBrep.Translate(0.0, 0.0, 0.0005);
        vm.Session.RefreshSurfaceWithFaces(edited, duplicateBrep.Faces.ToList<BrepFace>());
        List<string> stringList = new List<string>();
        // LastDragNeighbourFaces reports how many faces the last drag step evaluated against.
        if (vm.Session.LastDragNeighbourFaces > 8)
          stringList.Add(string.Format("evaluated against {0} faces", vm.Session.LastDragNeighbourFaces));
        if (vm.EvaluationDots.Count != count)
          stringList.Add(string.Format("{0} results after the drag step, {1} before", vm.EvaluationDots.Count, count));
        return stringList.Count == 0 ? null : string.Join("; ", stringList);
      }
    }

    /// <summary>
    /// An update raised while the provider's faces are being read must not be lost: the shown data
    /// must come from the updated partner, which no longer meets the shared edge.
    /// </summary>
    private static string UpdateDuringEvaluationIsNotLost()
    {
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        GlobalEdgeContinuityViewModel continuityViewModel = new GlobalEdgeContinuityViewModel(doc);
        TestGECRegressionCommand.UseDefaultSettings(continuityViewModel);
        Brep[] kinkedStrips = TestGECRegressionCommand.KinkedStrips(1.0);
        Brep duplicateBrep = kinkedStrips[1].DuplicateBrep();
        duplicateBrep.Translate(0.0, 0.0, 1.0);
        // The provider returns the touching strip on its first read and then switches to the copy
        // lifted one unit.
        continuityViewModel.DataProvider = new TestGECRegressionCommand.UpdatingProvider(kinkedStrips[0], kinkedStrips[1], duplicateBrep);
        // A result at the shared edge midpoint would mean the view model kept the data read before
        // the update.
        return double.IsNaN(TestGECRegressionCommand.SharedEdgeMaxRel(continuityViewModel)) ? null : "the shared edge of the data before the update is shown";
      }
    }

    /// <summary>
    /// A selected edge that drops out while its surface is dragged away must stay selected and,
    /// once the surface returns, reappear once with its old number.
    /// </summary>
    private static string DragKeepsSelectionOutOfRange()
    {
      Point3d rightEdge;
      int number;
      using (RhinoDoc doc = RhinoDoc.CreateHeadless(null))
      {
        // Three unit squares: the dragged one at the origin, one to its right sharing x=1, and one
        // above sharing y=1.
        Brep dragged = Brep.CreateFromCornerPoints(new Point3d(0.0, 0.0, 0.0), new Point3d(1.0, 0.0, 0.0), new Point3d(1.0, 1.0, 0.0), new Point3d(0.0, 1.0, 0.0), 0.001);
        Brep right = Brep.CreateFromCornerPoints(new Point3d(1.0, 0.0, 0.0), new Point3d(2.0, 0.0, 0.0), new Point3d(2.0, 1.0, 0.0), new Point3d(1.0, 1.0, 0.0), 0.001);
        Brep top = Brep.CreateFromCornerPoints(new Point3d(0.0, 1.0, 0.0), new Point3d(1.0, 1.0, 0.0), new Point3d(1.0, 2.0, 0.0), new Point3d(0.0, 2.0, 0.0), 0.001);
        GlobalEdgeContinuityViewModel viewModel = TestGECRegressionCommand.NewEvaluatedModel(doc, new Brep[] { dragged, right, top }, null);
        Guid edited = viewModel.Session.Guids.First<Guid>(g => doc.Objects.FindId(g).Geometry.GetBoundingBox(true).Min.DistanceTo(Point3d.Origin) < 0.01);
        rightEdge = new Point3d(1.0, 0.5, 0.0);
        EvalDot evalDot = viewModel.EvaluationDots.FirstOrDefault<EvalDot>(d => d.Position.DistanceTo(rightEdge) < 0.01);
        if (evalDot == null)
          return "the right edge was not evaluated";
        number = evalDot.id;
        viewModel.SetSelection(number);
        Brep movedAway = dragged.DuplicateBrep();
        // Moving 0.5 in −X puts the dragged square's right side at x=0.5, away from the right
        // square, so that edge is no longer shared.
        movedAway.Translate(-0.5, 0.0, 0.0);
        viewModel.Session.RefreshSurfaceWithFaces(edited, movedAway.Faces.ToList<BrepFace>());
        // SetEquals requires the selection to be exactly the old number, neither empty nor with
        // extra entries.
        if (!viewModel.CurrentDotIndices.SetEquals(new int[1]
        {
          number
        }))
          return string.Format("out of range, edge {0} is selected instead of {1}", string.Join<int>(",", viewModel.CurrentDotIndices), number);
        // Refreshing with an unmoved copy puts the square back in contact with its right
        // neighbour.
        viewModel.Session.RefreshSurfaceWithFaces(edited, dragged.DuplicateBrep().Faces.ToList<BrepFace>());
        if (!viewModel.CurrentDotIndices.SetEquals(new int[1]
        {
          number
        }))
          return string.Format("back in range, edge {0} is selected instead of {1}", string.Join<int>(",", viewModel.CurrentDotIndices), number);
        // Counts results within 0.01 of (1, 0.5, 0); more than one would mean the returned edge
        // was added alongside a kept one.
        int onRightEdge = viewModel.EvaluationDots.Count<EvalDot>(d => d.Position.DistanceTo(rightEdge) < 0.01);
        if (onRightEdge != 1)
          return string.Format("{0} results on the right edge after it came back", onRightEdge);
        return viewModel.EvaluationDots.Any<EvalDot>(d => d.id == number && d.Position.DistanceTo(rightEdge) < 0.01) ? null : "the returned edge has another number";
      }
    }

    /// <summary>
    /// Returns the session's strip at negative X, the mirrored one; First throws if there is none.
    /// </summary>
    private static Guid DraggedStrip(
      RhinoDoc doc,
      GlobalEdgeContinuityViewModel vm)
    {
      return vm.Session.Guids.First<Guid>(g => doc.Objects.FindId(g)?.Geometry is Brep brep && brep.GetBoundingBox(true).Min.X < -0.1);
    }

    /// <summary>
    /// Builds a three-sample result along the X axis whose last sample carries the given gap, angle
    /// and curvature deviation while the others are zero, so the classifier sees exactly these
    /// maxima.
    /// </summary>
    private static EdgeEvaluation Synthetic(
      double maxDist,
      double maxAngle,
      double maxRel,
      bool hasKink)
    {
      List<Point3d> points = new List<Point3d>() { new Point3d(0.0, 0.0, 0.0), new Point3d(1.0, 0.0, 0.0), new Point3d(2.0, 0.0, 0.0) };
      List<Vector3d> normals = new List<Vector3d>() { Vector3d.ZAxis, Vector3d.ZAxis, Vector3d.ZAxis };
      return EdgeEvaluation.Create(points[1], null, null, null, null, points, new List<double>() { 0.0, 0.0, maxDist }, new List<double>() { 0.0, 0.0, maxAngle }, new List<double>() { 0.0, 0.0, maxRel }, normals, hasKink);
    }

    /// <summary>
    /// Matches any point on the line x=0, z=1 within 0.01, whatever its Y, which is where the two
    /// kinked strips meet.
    /// </summary>
    private static bool IsOnSharedEdge(Point3d p)
    {
      return Math.Abs(p.X) < 0.01 && Math.Abs(p.Z - 1.0) < 0.01;
    }

    private static int ResultsOnSharedEdge(GlobalEdgeContinuityViewModel vm)
    {
      return vm.EvaluationDots.Count<EvalDot>(d => TestGECRegressionCommand.IsOnSharedEdge(d.Position));
    }

    /// <summary>
    /// Builds two unit-wide strips that meet along the line x=0, z=1 with a tangent break of
    /// kinkDegrees. At 0° both arcs are horizontal where they meet and have the same radius, so the
    /// join is smooth.
    /// </summary>
    private static Brep[] KinkedStrips(double kinkDegrees)
    {
      // A unit arc from 60° to 90° in the XZ plane runs from (0.5, 0, ≈0.866) to (0, 0, 1).
      ArcCurve arcCurve = new ArcCurve(new Arc(new Circle(new Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.ZAxis), 1.0), new Interval(RhinoMath.ToRadians(60.0), RhinoMath.ToRadians(90.0))));
      Curve duplicateCurve = arcCurve.DuplicateCurve();
      // Mirroring in the YZ plane gives the partner arc from (−0.5, 0, ≈0.866) to (0, 0, 1).
      duplicateCurve.Transform(Transform.Mirror(Plane.WorldYZ));
      // Rotating about the Y axis through the shared point (0, 0, 1) keeps that point fixed and
      // tilts only the partner.
      duplicateCurve.Transform(Transform.Rotation(RhinoMath.ToRadians(kinkDegrees), Vector3d.YAxis, new Point3d(0.0, 0.0, 1.0)));
      Vector3d extrusionVector = new Vector3d(0.0, 1.0, 0.0);
      // Extruding along +Y by one unit makes each strip span y 0 to 1, so the shared edge midpoint
      // is (0, 0.5, 1).
      Brep brep1 = Surface.CreateExtrusion(arcCurve, extrusionVector).ToBrep();
      Brep brep2 = Surface.CreateExtrusion(duplicateCurve, extrusionVector).ToBrep();
      return new Brep[2]{ brep1, brep2 };
    }

    /// <summary>
    /// Creates a view model on the default profile, applies the optional settings change, adds
    /// every brep to the document and the session, and evaluates once.
    /// </summary>
    private static GlobalEdgeContinuityViewModel NewEvaluatedModel(
      RhinoDoc doc,
      IEnumerable<Brep> breps,
      Action<EvaluationSettingsProfile> settings)
    {
      GlobalEdgeContinuityViewModel continuityViewModel = new GlobalEdgeContinuityViewModel(doc);
      TestGECRegressionCommand.UseDefaultSettings(continuityViewModel);
      // The change is made before RefreshData, so the first evaluation already uses it.
      if (settings != null)
        settings(continuityViewModel.CurrentProfile);
      foreach (Brep brep in breps)
        continuityViewModel.Session.Guids.Add(doc.Objects.AddBrep(brep));
      // A single RefreshData evaluates all breps together after they are added.
      continuityViewModel.Session.RefreshData();
      return continuityViewModel;
    }

    /// <summary>
    /// Each check calls this before evaluating, so results are measured against
    /// EvaluationSettingsProfile.Default.
    /// </summary>
    private static void UseDefaultSettings(
      GlobalEdgeContinuityViewModel vm)
    {
      vm.Session.UseUserProfile(EvaluationSettingsProfile.Default);
    }

    /// <summary>
    /// Returns the curvature deviation of the result nearest (0, 0.5, 1), or NaN when no result
    /// lies within 0.01 of that point; callers test for NaN.
    /// </summary>
    private static double SharedEdgeMaxRel(GlobalEdgeContinuityViewModel vm)
    {
      Point3d mid = new Point3d(0.0, 0.5, 1.0);
      EvalDot evalDot = vm.EvaluationDots.OrderBy<EvalDot, double>(d => d.Position.DistanceTo(mid)).FirstOrDefault<EvalDot>();
      return evalDot == null || evalDot.Position.DistanceTo(mid) > 0.01 ? double.NaN : evalDot.MaxRel;
    }

    /// <summary>
    /// Gives other code in the assembly the same default-profile setup the checks use.
    /// </summary>
    internal static void UseShippedDefaults(
      GlobalEdgeContinuityViewModel vm)
    {
      TestGECRegressionCommand.UseDefaultSettings(vm);
    }

    /// <summary>
    /// Provider whose surrounding faces change while they are being read, to test an update
    /// arriving during evaluation.
    /// </summary>
    private sealed class UpdatingProvider : IGECDataProvider, IConditionallyEditableProperty, INotifyPropertyChanged, IDisposable
    {
      private Brep _around;
      private readonly Brep _updated;

      public UpdatingProvider(Brep face, Brep around, Brep updated)
      {
        this.Face = face;
        this._around = around;
        this._updated = updated;
      }

      public Brep Face { get; }

      /// <summary>
      /// The first read returns the original partner but switches to the updated one and raises
      /// UpdateRequired; later reads return the updated partner and raise nothing.
      /// </summary>
      public IList<Brep> SurroundingBrepFaces
      {
        get
        {
          Brep around = this._around;
          if (this._around != this._updated)
          {
            this._around = this._updated;
            EventHandler updateRequired = this.UpdateRequired;
            if (updateRequired != null)
              updateRequired(this, EventArgs.Empty);
          }
          return new List<Brep>(1) { around };
        }
      }

      public EvaluationSettingsProfile Profile
      {
        get
        {
          // Supplies no profile of its own.
          return null;
        }
      }

      public bool CanEdit(string propertyName)
      {
        return true;
      }

      public void NotifyGECViewModelChanged(
        GlobalEdgeContinuityViewModel viewModel)
      {
      }

      public event EventHandler UpdateRequired;

      /// <summary>
      /// Handlers are accepted but not stored, so this event is not raised.
      /// </summary>
      public event PropertyChangedEventHandler PropertyChanged
      {
        add
        {
        }
        remove
        {
        }
      }

      public void Dispose()
      {
      }
    }

    /// <summary>
    /// Fixed provider with a given face, surroundings and profile; it raises no events and refuses
    /// edits to DTol only.
    /// </summary>
    private sealed class TestProvider : IGECDataProvider, IConditionallyEditableProperty, INotifyPropertyChanged, IDisposable
    {
      public TestProvider(
        Brep face,
        IList<Brep> around,
        EvaluationSettingsProfile profile)
      {
        this.Face = face;
        this.SurroundingBrepFaces = around;
        this.Profile = profile;
      }

      public Brep Face { get; }

      public IList<Brep> SurroundingBrepFaces { get; }

      public EvaluationSettingsProfile Profile { get; }

      public bool CanEdit(string propertyName)
      {
        // Only DTol is locked, letting the checks see both a locked and an editable property.
        return propertyName != "DTol";
      }

      public void NotifyGECViewModelChanged(
        GlobalEdgeContinuityViewModel viewModel)
      {
      }

      /// <summary>
      /// Handlers are not stored, so the data never changes while the provider is attached.
      /// </summary>
      public event EventHandler UpdateRequired
      {
        add
        {
        }
        remove
        {
        }
      }

      public event PropertyChangedEventHandler PropertyChanged
      {
        add
        {
        }
        remove
        {
        }
      }

      public void Dispose()
      {
      }
    }
  }
}
