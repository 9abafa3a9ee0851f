/*
 * Runs a hidden Rhino command that exercises the outcome-reporting Boolean API
 * (BrepBoolean.Difference, Intersection and Union) and the Brep.CreateBooleanUnionWithIndexMap
 * method on small box inputs. Each outcome is recorded as a named pass or fail check in a shared
 * Rh74782CheckLog. RunCommand prints a header, calls each Check method in turn, and reports the
 * log. The Check methods build their own inputs and share nothing but the log, so their order only
 * sets the order of the report. Guards around indexing turn a wrong result count into one failed
 * check instead of an exception that would end the run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;

namespace Commands.Commands.Developer.Bill
{
    [CommandStyle(Style.Hidden)]
    public partial class TestBillBrepBooleanRoundTrip : Command
    {
        /// <summary>
        /// The typed command name differs from the class name. It is also passed to log.Report as
        /// the title of the summary.
        /// </summary>
        public override string EnglishName => "TestBrepBooleanRoundTrip";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // A single log collects every check from all nine Check methods below, so the final
            // report covers the whole run.
            var log = new Rh74782CheckLog();
            RhinoApp.WriteLine(new string('=', 62));
            RhinoApp.WriteLine("RH-74782 BrepBoolean managed round-trip");
            // The time and the running Rhino version are printed so that a saved command-line
            // transcript records which build produced these results.
            RhinoApp.WriteLine($"run at {DateTime.Now:yyyy-MM-dd HH:mm:ss}, " +
                               $"Rhino {RhinoApp.Version}");
            RhinoApp.WriteLine(new string('=', 62));

            // Each Check method writes its own section heading and checks into the log. A failed
            // check does not stop later ones, because failures are recorded rather than thrown.
            CheckWireValues(log);
            CheckDifference(log);
            CheckIntersection(log);
            CheckUnion(log);
            CheckUnionIndexMap(log);
            CheckLooserTolerance(log);
            CheckConvenienceOverloads(log);
            CheckArgumentHandling(log);
            CheckGeneralContract(log);

            // Pass or fail is carried by the log's report. The command returns Success whether or
            // not any check failed.
            log.Report(EnglishName);
            return Result.Success;
        }

        // --- Difference ---

        static void CheckDifference(Rh74782CheckLog log)
        {
            RhinoApp.WriteLine("");
            // First case: the cutter's coordinate ranges (5..6 on the first two axes) lie clear of
            // the input's 0..1 ranges. The input should come back as one Unchanged result that
            // credits input 0 and no cutter.
            RhinoApp.WriteLine("Difference, cutter misses the Brep entirely");

            // Every other wrapper in the SDK returns a Brep[] and cannot
            // distinguish untouched from consumed, which is the whole point of
            // exposing the outcome list.
            var untouched = BrepBoolean.Difference(
                Rh74782.MakeBox(0, 1, 0, 1, 0, 1),
                new[] { Rh74782.MakeBox(5, 6, 5, 6, 0, 1) }, Rh74782.Tol);

            log.Check("results is not null", untouched != null);
            log.Check("one result", untouched.Results.Length == 1,
                $"got {untouched.Results.Length}");
            // Individual fields are inspected only when the count is right. Otherwise Results[0]
            // could throw and end the command before the log is reported.
            if (untouched.Results.Length == 1)
            {
                var r = untouched.Results[0];
                log.Check("outcome is Unchanged", r.Outcome == BrepBooleanOutcome.Unchanged,
                    r.Outcome.ToString());
                log.Check("Brep survived", r.Brep != null);
                log.Check("no cutter credited", r.SecondSetIndices.Length == 0,
                    Rh74782.Show(r.SecondSetIndices));
                log.Check("input 0 credited", r.FirstSetIndices.SequenceEqual(new[] { 0 }),
                    Rh74782.Show(r.FirstSetIndices));
            }
            // SomethingHappened must be false when the only result is Unchanged. This is the
            // aggregate form of the per-result outcome above.
            log.Check("SomethingHappened is false", !untouched.SomethingHappened);

            RhinoApp.WriteLine("");
            // Second case: the cutter overlaps the right half of the unit box (0.5..1.5 on the
            // first axis). One Modified result should credit cutter 0 in SecondSetIndices.
            RhinoApp.WriteLine("Difference, cutter takes a bite");
            var bitten = BrepBoolean.Difference(
                Rh74782.MakeBox(0, 1, 0, 1, 0, 1),
                new[] { Rh74782.MakeBox(0.5, 1.5, 0, 1, 0, 1) }, Rh74782.Tol);
            log.Check("one result", bitten.Results.Length == 1,
                $"got {bitten.Results.Length}");
            if (bitten.Results.Length == 1)
            {
                var r = bitten.Results[0];
                log.Check("outcome is Modified", r.Outcome == BrepBooleanOutcome.Modified,
                    r.Outcome.ToString());
                log.Check("Brep present", r.Brep != null);
                log.Check("cutter 0 credited", r.SecondSetIndices.SequenceEqual(new[] { 0 }),
                    Rh74782.Show(r.SecondSetIndices));
            }
            log.Check("SomethingHappened is true", bitten.SomethingHappened);

            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("Difference, cutter swallows the Brep  (the case the ticket exists for)");
            // The target spans 0.25..0.75 on every axis and the swallower spans -1..2. The target
            // lies wholly inside the cutter, so the difference removes all of it.
            var target = Rh74782.MakeBox(0.25, 0.75, 0.25, 0.75, 0.25, 0.75);
            var swallower = Rh74782.MakeBox(-1, 2, -1, 2, -1, 2);
            var consumed = BrepBoolean.Difference(target, new[] { swallower }, Rh74782.Tol);

            // reference case, same cutter, input far from it.
            var untouchedCase = BrepBoolean.Difference(
                Rh74782.MakeBox(0, 1, 0, 1, 0, 1),
                new[] { Rh74782.MakeBox(5, 6, 5, 6, 0, 1) }, Rh74782.Tol);

            // A fully consumed input yields zero results. Succeeded stays true and Failures stays
            // empty, so "nothing left" is not mistaken for an error.
            log.Check("consumed input yields no result", consumed.Results.Length == 0,
                $"got {consumed.Results.Length}: {Rh74782.ShowOutcomes(consumed.Results)}");
            log.Check("consumed run still succeeded", consumed.Succeeded);
            log.Check("no failures reported", consumed.Failures.Length == 0,
                $"got {consumed.Failures.Length}");
            log.Check("untouched input yields one result",
                untouchedCase.Results.Length == 1, $"got {untouchedCase.Results.Length}");
            // The check needs 0 results for the consumed case against 1 for the untouched case.
            // Equal counts would mean a caller could not tell the two situations apart.
            log.Check("the two cases are distinguishable",
                consumed.Results.Length != untouchedCase.Results.Length,
                "if these match, the new API is no better than the old one");

            // What the pre-change API returns for the SAME two cases.
            var oldUntouched = Brep.CreateBooleanDifference(
                new[] { Rh74782.MakeBox(0, 1, 0, 1, 0, 1) },
                new[] { Rh74782.MakeBox(5, 6, 5, 6, 0, 1) }, Rh74782.Tol);
            // The existing Brep.CreateBooleanDifference is run on the same two setups. The target
            // and swallower instances are reused, so the geometry is identical.
            var oldConsumed = Brep.CreateBooleanDifference(
                new[] { target },
                new[] { swallower }, Rh74782.Tol);
            RhinoApp.WriteLine($"  old CreateBooleanDifference: untouched -> " +
                               $"{Describe(oldUntouched)}, consumed -> {Describe(oldConsumed)}");
            // The descriptions are compared as strings. Describe keeps a null return ("null")
            // distinct from an empty array ("0 brep(s)"), so the check passes only if both calls
            // return the same shape of answer.
            log.Check("old API cannot tell them apart",
                Describe(oldUntouched) == Describe(oldConsumed),
                $"untouched={Describe(oldUntouched)} consumed={Describe(oldConsumed)} - " +
                "if these differ the old API was already sufficient");
        }

        /// <summary>
        /// Turns a Brep[] into a short summary: "null" for a null array, otherwise the element
        /// count, for example "2 brep(s)".
        /// </summary>
        static string Describe(Brep[] breps) =>
            breps == null ? "null" : $"{breps.Length} brep(s)";

        // --- Intersection ---

        static void CheckIntersection(Rh74782CheckLog log)
        {
            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("Intersection, overlapping");
            // The inputs partly overlap, so the intersection is a new piece. That piece should
            // read Modified and credit index 0 from both the first and the second set.
            var crossing = BrepBoolean.Intersection(
                Rh74782.MakeBox(0, 1, 0, 1, 0, 1),
                new[] { Rh74782.MakeBox(0.5, 1.5, 0, 1, 0, 1) }, Rh74782.Tol);
            log.Check("one result", crossing.Results.Length == 1,
                $"got {crossing.Results.Length}");
            if (crossing.Results.Length == 1)
            {
                var r = crossing.Results[0];
                log.Check("outcome is Modified", r.Outcome == BrepBooleanOutcome.Modified,
                    r.Outcome.ToString());
                log.Check("both sets credited",
                    r.FirstSetIndices.SequenceEqual(new[] { 0 }) &&
                    r.SecondSetIndices.SequenceEqual(new[] { 0 }),
                    $"first={Rh74782.Show(r.FirstSetIndices)} " +
                    $"second={Rh74782.Show(r.SecondSetIndices)}");
            }

            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("Intersection, enclosed input survives whole");
            // The input (0.25..0.75) lies inside the other operand (-1..2), so the intersection is
            // the input itself. The result should read Unchanged and credit nothing from the
            // second set.
            var whole = BrepBoolean.Intersection(
                Rh74782.MakeBox(0.25, 0.75, 0.25, 0.75, 0.25, 0.75),
                new[] { Rh74782.MakeBox(-1, 2, -1, 2, -1, 2) }, Rh74782.Tol);
            log.Check("one result", whole.Results.Length == 1,
                $"got {whole.Results.Length}");
            if (whole.Results.Length == 1)
            {
                var r = whole.Results[0];
                log.Check("outcome is Unchanged", r.Outcome == BrepBooleanOutcome.Unchanged,
                    r.Outcome.ToString());
                log.Check("nothing from second set", r.SecondSetIndices.Length == 0,
                    Rh74782.Show(r.SecondSetIndices));
            }

            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("Intersection, one input meets nothing");
            // The multi-input case: only input 0 intersects, so only its piece
            // comes back. The result must still name input 0, not renumber it.
            var nearA = Rh74782.MakeBox(0, 10, 0, 10, 0, 10);
            // Here nearA spans 0..10 and farA spans 30..40. The cutter's ranges (5..15, 2..8,
            // 2..8) overlap nearA only, so farA contributes nothing.
            var farA = Rh74782.MakeBox(30, 40, 30, 40, 30, 40);
            var cutter = Rh74782.MakeBox(5, 15, 2, 8, 2, 8);
            var partial = BrepBoolean.Intersection(
                new[] { nearA, farA }, new[] { cutter }, Rh74782.Tol, false, false, true);

            log.Check("only the intersecting input yields a result", partial.Results.Length == 1,
                $"got {partial.Results.Length}: {Rh74782.ShowOutcomes(partial.Results)}");
            if (partial.Results.Length == 1)
            {
                var r = partial.Results[0];
                log.Check("result names first-set 0", r.FirstSetIndices.SequenceEqual(new[] { 0 }),
                    Rh74782.Show(r.FirstSetIndices));
                // The far input must not show up in any result's FirstSetIndices. It should be
                // neither credited nor given an empty placeholder result.
                log.Check("the far-away input is named nowhere",
                    !partial.Results.SelectMany(x => x.FirstSetIndices).Contains(1),
                    Rh74782.Show(partial.Results.SelectMany(x => x.FirstSetIndices)));
            }
        }

        // --- Union ---

        static void CheckUnion(Rh74782CheckLog log)
        {
            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("Union, two overlapping boxes merge");
            // The boxes overlap on 0.5..1 along the first axis, so they fuse into one Modified
            // Brep. Sorting FirstSetIndices before comparing to {0,1} allows either order.
            var merged = BrepBoolean.Union(
                new[]
                {
                    Rh74782.MakeBox(0, 1, 0, 1, 0, 1),
                    Rh74782.MakeBox(0.5, 1.5, 0, 1, 0, 1)
                },
                Rh74782.Tol, false, false, true);

            log.Check("one result", merged.Results.Length == 1,
                $"got {merged.Results.Length}");
            if (merged.Results.Length == 1)
            {
                var r = merged.Results[0];
                log.Check("outcome is Modified", r.Outcome == BrepBooleanOutcome.Modified,
                    r.Outcome.ToString());
                log.Check("both inputs credited",
                    r.FirstSetIndices.OrderBy(i => i).SequenceEqual(new[] { 0, 1 }),
                    Rh74782.Show(r.FirstSetIndices));
                // Union takes a single input collection, so SecondSetIndices is expected to be
                // empty rather than null.
                log.Check("union has no second set", r.SecondSetIndices.Length == 0,
                    Rh74782.Show(r.SecondSetIndices));
            }

            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("Union, two disjoint boxes stay separate");
            // The second box (5..6) is apart from the first (0..1). Two Unchanged results are
            // expected, and together they must account for inputs 0 and 1 exactly once each, in
            // any order.
            var separate = BrepBoolean.Union(
                new[]
                {
                    Rh74782.MakeBox(0, 1, 0, 1, 0, 1),
                    Rh74782.MakeBox(5, 6, 5, 6, 0, 1)
                },
                Rh74782.Tol, false, false, true);

            log.Check("two results", separate.Results.Length == 2,
                $"got {separate.Results.Length}");
            log.Check("both Unchanged",
                separate.Results.All(r => r.Outcome == BrepBooleanOutcome.Unchanged),
                Rh74782.ShowOutcomes(separate.Results));
            log.Check("inputs 0 and 1 both accounted for",
                separate.Results.SelectMany(r => r.FirstSetIndices)
                        .OrderBy(i => i).SequenceEqual(new[] { 0, 1 }),
                Rh74782.Show(separate.Results.SelectMany(r => r.FirstSetIndices)));

            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("Union, one box swallowed by another");
            var outer = Rh74782.MakeBox(0, 2, 0, 2, 0, 2);
            var inner = Rh74782.MakeBox(0.5, 1.5, 0.5, 1.5, 0.5, 1.5);
            // Here inner (0.5..1.5) lies entirely inside outer (0..2). The union equals outer, so
            // one Unchanged result is expected that names only input 0.
            var absorbed = BrepBoolean.Union(new[] { outer, inner }, Rh74782.Tol, false, false, true);

            log.Check("one result", absorbed.Results.Length == 1,
                $"got {absorbed.Results.Length}: {Rh74782.ShowOutcomes(absorbed.Results)}");
            if (absorbed.Results.Length == 1)
            {
                var r = absorbed.Results[0];
                log.Check("survivor reads Unchanged", r.Outcome == BrepBooleanOutcome.Unchanged,
                    r.Outcome.ToString());
                log.Check("survivor has a Brep", r.Brep != null);
                log.Check("survivor names only the outer box", r.FirstSetIndices.SequenceEqual(new[] { 0 }),
                    Rh74782.Show(r.FirstSetIndices));
                // The swallowed input 1 added nothing to the union. It must appear in no result's
                // index list.
                log.Check("the swallowed input is named nowhere",
                    !absorbed.Results.SelectMany(x => x.FirstSetIndices).Contains(1),
                    Rh74782.Show(absorbed.Results.SelectMany(x => x.FirstSetIndices)));
            }
        }

        // --- RH-79381: the IndexMap siblings ---

        static void CheckUnionIndexMap(Rh74782CheckLog log)
        {
            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("RH-79381 index map, two overlapping boxes");
            int[][] indexMap;
            // The indexMap out array pairs with the returned Brep array: entry i lists the input
            // indices that make up result i.
            Brep[] merged = Brep.CreateBooleanUnionWithIndexMap(
                new[]
                {
                    Rh74782.MakeBox(0, 1, 0, 1, 0, 1),
                    Rh74782.MakeBox(0.5, 1.5, 0, 1, 0, 1)
                },
                Rh74782.Tol, false, out indexMap);
            log.Check("one result", merged != null && merged.Length == 1,
                merged == null ? "null" : $"got {merged.Length}");
            if (merged != null && merged.Length == 1)
            {
                // The map must have exactly one entry per returned Brep, so that indexMap[i] can
                // always be read alongside merged[i].
                log.Check("map is as long as the results", indexMap.Length == merged.Length,
                    $"{merged.Length} results, {indexMap.Length} entries");
                // Casting to object forces a plain reference comparison, bypassing any == operator
                // the Brep type might define.
                log.Check("no null in the results",
                    merged.All(b => (object)b != null));
                log.Check("both inputs credited",
                    indexMap[0].OrderBy(i => i).SequenceEqual(new[] { 0, 1 }),
                    Rh74782.Show(indexMap[0]));
            }

            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("RH-79381 index map, two disjoint boxes");
            Brep[] separate = Brep.CreateBooleanUnionWithIndexMap(
                new[]
                {
                    Rh74782.MakeBox(0, 1, 0, 1, 0, 1),
                    Rh74782.MakeBox(5, 6, 5, 6, 0, 1)
                },
                Rh74782.Tol, false, out indexMap);
            log.Check("two results", separate != null && separate.Length == 2,
                separate == null ? "null" : $"got {separate.Length}");
            if (separate != null && separate.Length == 2)
            {
                log.Check("map is as long as the results", indexMap.Length == 2,
                    $"got {indexMap.Length}");
                // With two disjoint inputs, each result comes from exactly one input. Every map
                // entry should hold a single index, and together the entries should cover {0,1}.
                log.Check("one input per entry", indexMap.All(e => e.Length == 1),
                    string.Join(" ", indexMap.Select(e => Rh74782.Show(e))));
                log.Check("both inputs accounted for",
                    indexMap.SelectMany(e => e).OrderBy(i => i).SequenceEqual(new[] { 0, 1 }),
                    Rh74782.Show(indexMap.SelectMany(e => e)));
            }

            // An input that contributed nothing must be dropped from the map
            // along with its result.
            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("RH-79381 index map, one box swallowed by another");
            // This repeats the swallowed-box union through the index-map method. Only input 0 may
            // appear in the map.
            Brep[] absorbed = Brep.CreateBooleanUnionWithIndexMap(
                new[]
                {
                    Rh74782.MakeBox(0, 2, 0, 2, 0, 2),
                    Rh74782.MakeBox(0.5, 1.5, 0.5, 1.5, 0.5, 1.5)
                },
                Rh74782.Tol, false, out indexMap);
            log.Check("one result", absorbed != null && absorbed.Length == 1,
                absorbed == null ? "null" : $"got {absorbed.Length}");
            if (indexMap != null && indexMap.Length == 1)
            {
                log.Check("only the outer box credited",
                    indexMap[0].SequenceEqual(new[] { 0 }), Rh74782.Show(indexMap[0]));
                log.Check("the swallowed input is named nowhere",
                    !indexMap.SelectMany(e => e).Contains(1),
                    Rh74782.Show(indexMap.SelectMany(e => e)));
            }

            // one input whose shells are wholly disjoint can
            // yield two results from a single input
            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("RH-79381 index map, one input holding two disjoint shells");
            // A single Brep is given two shells by appending a second box at 10..11 on the first
            // axis, well clear of the first box at 0..1.
            var twoShells = Rh74782.MakeBox(0, 1, 0, 1, 0, 1);
            twoShells.Append(Rh74782.MakeBox(10, 11, 0, 1, 0, 1));
            // Append changes the Brep's topology. Cached tolerances, bounding boxes and flags are
            // recomputed before the Brep is used as an input.
            twoShells.SetTolerancesBoxesAndFlags(true, true, true, true, true, true, true, true);
            Brep[] grown = Brep.CreateBooleanUnionWithIndexMap(
                new[] { twoShells }, Rh74782.Tol, false, out indexMap);
            // One input can yield two results when its shells do not touch. Both map entries must
            // then name that same input 0.
            log.Check("two results", grown != null && grown.Length == 2,
                grown == null ? "null" : $"got {grown.Length}");
            if (indexMap != null && indexMap.Length == 2)
                log.Check("each result names input 0",
                    indexMap.All(e => e.SequenceEqual(new[] { 0 })),
                    string.Join(" ", indexMap.Select(e => Rh74782.Show(e))));

            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("RH-79381 index map, a null input");
            bool rejected = false;
            // A null element is expected to be rejected. The catch clause also matches
            // ArgumentNullException, since it derives from ArgumentException. Any other exception
            // type propagates and ends the command.
            try
            {
                Brep.CreateBooleanUnionWithIndexMap(
                    new[] { Rh74782.MakeBox(0, 1, 0, 1, 0, 1), null }, Rh74782.Tol, false, out indexMap);
            }
            catch (ArgumentException) { rejected = true; }
            log.Check("ArgumentException rather than renumbered indices", rejected);
        }

        // --- tryLooserTolerance ---

        static void CheckLooserTolerance(Rh74782CheckLog log)
        {
            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("tryLooserTolerance, both paths on a clean input");
            // A clean overlap is the one case where the retry can legitimately
            // make no difference, so both paths must agree here.
            var sets = new[] { Rh74782.MakeBox(0, 1, 0, 1, 0, 1) };
            var cutter = new[] { Rh74782.MakeBox(0.5, 1.5, 0, 1, 0, 1) };

            // The last argument turns the retry at a looser tolerance on or off. Only the run with
            // the retry off has a RaisedTolerance value that can be predicted.
            var looser = BrepBoolean.Difference(sets, cutter, Rh74782.Tol, true, true, true);
            var strict = BrepBoolean.Difference(sets, cutter, Rh74782.Tol, true, true, false);

            log.Check("retry declined -> RaisedTolerance is false", !strict.RaisedTolerance,
                strict.RaisedTolerance.ToString());
            // On a clean overlap both runs should succeed with the same result count and outcomes.
            // Outcomes are compared through their ShowOutcomes text.
            log.Check("both succeed on a clean input", looser.Succeeded && strict.Succeeded,
                $"on={looser.Succeeded} off={strict.Succeeded}");
            log.Check("same result count", looser.Results.Length == strict.Results.Length,
                $"on={looser.Results.Length} off={strict.Results.Length}");
            log.Check("same outcomes",
                Rh74782.ShowOutcomes(looser.Results) == Rh74782.ShowOutcomes(strict.Results),
                $"on={Rh74782.ShowOutcomes(looser.Results)} off={Rh74782.ShowOutcomes(strict.Results)}");
        }

        // --- convenience overloads ---

        static void CheckConvenienceOverloads(Rh74782CheckLog log)
        {
            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("Convenience overloads match the explicit call");
            // The short overloads must agree with the explicit six-argument calls.
            var sets = Rh74782.MakeBox(0, 1, 0, 1, 0, 1);
            var cutter = new[] { Rh74782.MakeBox(0.5, 1.5, 0, 1, 0, 1) };

            // The short overload is compared against the explicit form with the retry on (true,
            // true, true).
            var viaShort = BrepBoolean.Difference(sets, cutter, Rh74782.Tol);
            var viaLong = BrepBoolean.Difference(new[] { sets }, cutter, Rh74782.Tol, true, true, true);
            log.Check("Difference overloads agree on count",
                viaShort.Results.Length == viaLong.Results.Length,
                $"short={viaShort.Results.Length} long={viaLong.Results.Length}");
            log.Check("Difference overloads agree on outcomes",
                Rh74782.ShowOutcomes(viaShort.Results) == Rh74782.ShowOutcomes(viaLong.Results),
                $"short={Rh74782.ShowOutcomes(viaShort.Results)} " +
                $"long={Rh74782.ShowOutcomes(viaLong.Results)}");

            // For Union, the short overload is compared against the explicit form with the retry
            // off. The RaisedTolerance check below confirms the short form does not retry either.
            var unionShort = BrepBoolean.Union(new[] { sets, cutter[0] }, Rh74782.Tol);
            var unionLong = BrepBoolean.Union(new[] { sets, cutter[0] }, Rh74782.Tol, true, true, false);
            log.Check("Union overloads agree on count",
                unionShort.Results.Length == unionLong.Results.Length,
                $"short={unionShort.Results.Length} long={unionLong.Results.Length}");
            log.Check("Union overloads agree on outcomes",
                Rh74782.ShowOutcomes(unionShort.Results) == Rh74782.ShowOutcomes(unionLong.Results),
                $"short={Rh74782.ShowOutcomes(unionShort.Results)} " +
                $"long={Rh74782.ShowOutcomes(unionLong.Results)}");
            log.Check("Union short overload declines the retry", !unionShort.RaisedTolerance,
                unionShort.RaisedTolerance.ToString());

            // This covers the third operation with the same pattern: the short form against the
            // explicit form with all flags true.
            var interShort = BrepBoolean.Intersection(sets, cutter, Rh74782.Tol);
            var interLong = BrepBoolean.Intersection(new[] { sets }, cutter, Rh74782.Tol, true, true, true);
            log.Check("Intersection overloads agree on count",
                interShort.Results.Length == interLong.Results.Length,
                $"short={interShort.Results.Length} long={interLong.Results.Length}");
            log.Check("Intersection overloads agree on outcomes",
                Rh74782.ShowOutcomes(interShort.Results) == Rh74782.ShowOutcomes(interLong.Results),
                $"short={Rh74782.ShowOutcomes(interShort.Results)} " +
                $"long={Rh74782.ShowOutcomes(interLong.Results)}");
        }

        // --- argument handling ---

        static bool Throws<T>(Action action) where T : Exception
        {
            try
            {
                action();
                return false;   // no exception at all
            }
            catch (Exception e)
            {
                // exact type, ArgumentNullException must not be satisfied by
                // ArgumentException
                return e.GetType() == typeof(T);
            }
        }

        static void CheckArgumentHandling(Rh74782CheckLog log)
        {
            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("Argument handling");
            var box = Rh74782.MakeBox(0, 1, 0, 1, 0, 1);

            // The casts to IEnumerable<Brep> or Brep pick the overload under test. A bare null
            // would be ambiguous between the single-Brep and collection overloads.
            log.Check("null breps throws ArgumentNullException",
                Throws<ArgumentNullException>(() =>
                    BrepBoolean.Union((IEnumerable<Brep>)null, Rh74782.Tol, true, true, true)));
            log.Check("null firstSet throws ArgumentNullException",
                Throws<ArgumentNullException>(() =>
                    BrepBoolean.Difference((IEnumerable<Brep>)null,
                        new[] { box }, Rh74782.Tol, true, true, true)));
            log.Check("null secondSet throws ArgumentNullException",
                Throws<ArgumentNullException>(() =>
                    BrepBoolean.Difference(new[] { box },
                        (IEnumerable<Brep>)null, Rh74782.Tol, true, true, true)));

            // The single-Brep Difference overload must reject a null Brep with
            // ArgumentNullException specifically.
            log.Check("null Brep throws ArgumentNullException",
                Throws<ArgumentNullException>(() =>
                    BrepBoolean.Difference((Brep)null, new[] { box }, Rh74782.Tol)));
            // A null element inside a non-null collection must give a plain ArgumentException, not
            // ArgumentNullException. The null is placed in the middle so it is not only the first
            // or last element that gets checked.
            log.Check("null element in breps throws ArgumentException",
                Throws<ArgumentException>(() =>
                    BrepBoolean.Union(new[] { box, (Brep)null, box },
                        Rh74782.Tol, true, true, true)));
            log.Check("null element in firstSet throws ArgumentException",
                Throws<ArgumentException>(() =>
                    BrepBoolean.Difference(new[] { box, (Brep)null },
                        new[] { box }, Rh74782.Tol, true, true, true)));
            log.Check("null element in secondSet throws ArgumentException",
                Throws<ArgumentException>(() =>
                    BrepBoolean.Difference(new[] { box },
                        new[] { box, (Brep)null }, Rh74782.Tol, true, true, true)));

            // three inputs far apart, so none of them intersect
            var disjoint = BrepBoolean.Union(
                new[]
                {
                    Rh74782.MakeBox(0, 1, 0, 1, 0, 1),
                    Rh74782.MakeBox(20, 21, 0, 1, 0, 1),
                    Rh74782.MakeBox(40, 41, 0, 1, 0, 1)
                },
                Rh74782.Tol, false, false, true);
            // Three boxes at 0, 20 and 40 on the first axis never touch. Their results must keep
            // the original indices 0, 1 and 2 rather than being renumbered.
            log.Check("three disjoint inputs keep indices 0,1,2",
                disjoint.Results.SelectMany(r => r.FirstSetIndices)
                        .OrderBy(i => i).SequenceEqual(new[] { 0, 1, 2 }),
                Rh74782.Show(disjoint.Results.SelectMany(r => r.FirstSetIndices)));

            // A non-null EMPTY collection is not an error, and it must not be
            // reported as one.
            var noCutters = BrepBoolean.Difference(new[] { box }, new Brep[0],
                Rh74782.Tol, true, true, true);
            log.Check("no cutters is not an error", noCutters != null && noCutters.Results != null);
            log.Check("no cutters leaves the input Unchanged",
                noCutters.Results.Length == 1 &&
                noCutters.Results[0].Outcome == BrepBooleanOutcome.Unchanged,
                Rh74782.ShowOutcomes(noCutters.Results));

            // An empty Union input should produce a non-null result object with zero results.
            var emptyUnion = BrepBoolean.Union(new Brep[0], Rh74782.Tol, true, true, true);
            log.Check("empty union is not an error", emptyUnion != null && emptyUnion.Results != null);
            log.Check("empty union has no results", emptyUnion.Results.Length == 0,
                $"got {emptyUnion.Results.Length}");
        }

        // --- general contract ---

        static void CheckGeneralContract(Rh74782CheckLog log)
        {
            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("General contract");
            // This rebuilds the overlap from CheckDifference to inspect the fields every
            // successful result should populate.
            var results = BrepBoolean.Difference(
                Rh74782.MakeBox(0, 1, 0, 1, 0, 1),
                new[] { Rh74782.MakeBox(0.5, 1.5, 0, 1, 0, 1) }, Rh74782.Tol);
            // With any count other than one, there is no single result to inspect. A failed check
            // is logged, and the method returns before Results[0] is read.
            if (results.Results.Length != 1)
            {
                log.Check("difference produced one result to inspect", false,
                    $"got {results.Results.Length}");
                return;
            }
            var r = results.Results[0];

            log.Check("Failures is not null", results.Failures != null);
            log.Check("Failures empty on success", results.Failures.Length == 0,
                $"got {results.Failures.Length}");
            log.Check("Succeeded is true", results.Succeeded);
            log.Check("Success flag set", r.Success);
            // Index and point arrays are expected to be empty rather than null, so callers can
            // iterate them without null checks.
            log.Check("index arrays never null",
                r.FirstSetIndices != null && r.SecondSetIndices != null);
            log.Check("point arrays never null",
                r.NakedEdgePoints != null && r.BadIntersectionPoints != null &&
                r.NonManifoldEdgePoints != null);
            // The harvested Brep must pass IsValid and give a valid bounding box. This shows the
            // geometry returned through the result object can be used directly.
            log.Check("harvested Brep is valid", r.Brep != null && r.Brep.IsValid);
            log.Check("harvested Brep is usable",
                r.Brep != null && r.Brep.GetBoundingBox(true).IsValid);
        }
    }
}
