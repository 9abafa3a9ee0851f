using System;
using System.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;
using Rhino.Render;

/// <summary>
/// Hidden command that seeds one purgeable item of each type into the current document and checks
/// the per-type and total counts that Purge reports.
/// </summary>
[CommandStyle(Style.Hidden)]
public class TestBillPurgeStatistics : Command
{
    public override string EnglishName => "TestBillPurgeStatistics";

    // Every filter we seeded content for, i.e. every count that should come
    // back 1 once each type has one uninstanced object to go after.
    private static readonly PurgeFilter[] SeededTypes = new[]
    {
        PurgeFilter.Layers,
        PurgeFilter.Groups,
        PurgeFilter.Linetypes,
        PurgeFilter.Dimstyles,
        PurgeFilter.Hatches,
        PurgeFilter.BlockDefinitions,
    };

    private static bool Check(string name, bool pass)
    {
        RhinoApp.WriteLine("  {0} -> {1}", name, pass ? "PASS" : "FAIL");
        return pass;
    }

    // Keep purging until the table reports nothing, so seeding has to start
    // from a clean baseline and leftover document state cannot spoil a count.
    private static bool PurgeUntilClean(RhinoDoc doc)
    {
        for (int i = 0; i < 5; i++)
        {
            // Each round can free items that an earlier round kept because something still
            // referenced them, so purging repeats until a round removes nothing.
            PurgeStatistics stats = doc.Purge(PurgeFilter.All);
            if (stats.TotalPurgedCount == 0)
                return true;
        }
        // Five rounds that all removed something count as a failure to reach a clean baseline.
        return false;
    }

    // Seed one uninstanced object of every type the test counts. Nothing in the
    // document references any of them, so every one is purgeable.
    private static bool SeedOneOfEach(RhinoDoc doc, string tag)
    {
        bool ok = true;

        // The tag keeps names unique, so the second seeding pass does not clash with leftovers
        // from the first.
        ok &= doc.Layers.Add("purge_layer_" + tag, Color.Red) >= 0;
        ok &= doc.Groups.Add() >= 0;

        // One dash of 3 and one gap of 1; negative lengths are gaps.
        double[] segments = { 3.0, -1.0 };
        ok &= doc.Linetypes.Add("purge_linetype_" + tag, segments) >= 0;
        ok &= doc.DimStyles.Add("purge_dimstyle_" + tag) >= 0;

        HatchPattern hatch = new HatchPattern();
        hatch.Name = "purge_hatch_" + tag;
        ok &= doc.HatchPatterns.Add(hatch) >= 0;

        Curve curve = new LineCurve(new Point3d(0, 0, 0), new Point3d(1, 0, 0));
        // Nothing in the document instances this block, so it stays purgeable.
        ok &= doc.InstanceDefinitions.Add("purge_block_" + tag, string.Empty, Point3d.Origin,
            new GeometryBase[] { curve }, new ObjectAttributes[] { new ObjectAttributes() }) >= 0;

        return ok;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
        RhinoApp.WriteLine("{0}:", EnglishName);
        RhinoApp.WriteLine("  (this command modifies the current document - use a scratch file)");
        bool pass = true;

        // 0. The seed below has to be the only purgeable content, or the counts
        //    cannot be attributed to it.
        pass &= Check("document purges to a clean baseline", PurgeUntilClean(doc));
        // If seeding failed the counts below would mean nothing, so the command stops here.
        if (!Check("seeded one of each type", SeedOneOfEach(doc, "a")))
            return Result.Failure;

        // Counts are taken after seeding and before the purge, so each should drop by exactly 1.
        int layersBefore      = doc.Layers.ActiveCount;
        int linetypesBefore   = doc.Linetypes.ActiveCount;
        int blockdefsBefore   = doc.InstanceDefinitions.ActiveCount;

        PurgeStatistics stats = doc.Purge(PurgeFilter.All);

        // 1. Each type reports exactly what was seeded.
        foreach (PurgeFilter f in SeededTypes)
        {
            int n = stats.PurgedCount(f);
            pass &= Check(string.Format("{0}: reported {1}, seeded 1", f, n), n == 1);
        }

        // 2. The counts reconcile with the tables themselves, so they are
        //    describing real removals rather than being invented.
        pass &= Check(string.Format("Layers ActiveCount {0} -> {1}",
            layersBefore, doc.Layers.ActiveCount),
            layersBefore - doc.Layers.ActiveCount == 1);
        pass &= Check(string.Format("Linetypes ActiveCount {0} -> {1}",
            linetypesBefore, doc.Linetypes.ActiveCount),
            linetypesBefore - doc.Linetypes.ActiveCount == 1);
        pass &= Check(string.Format("BlockDefinitions ActiveCount {0} -> {1}",
            blockdefsBefore, doc.InstanceDefinitions.ActiveCount),
            blockdefsBefore - doc.InstanceDefinitions.ActiveCount == 1);

        // 3. The total is the sum of the per-type counts it now reports.
        int summed = 0;
        // Every filter value except None and All is added up; each counts as its own type, and a
        // type that was not seeded adds 0.
        foreach (PurgeFilter f in (PurgeFilter[])Enum.GetValues(typeof(PurgeFilter)))
        {
            if (f == PurgeFilter.None || f == PurgeFilter.All)
                continue;
            summed += stats.PurgedCount(f);
        }
        pass &= Check(string.Format("total {0} equals the sum of the per-type counts {1}",
            stats.TotalPurgedCount, summed), stats.TotalPurgedCount == summed);

        // 4. Nothing is left to purge afterwards.
        pass &= Check("nothing left to purge afterwards", PurgeUntilClean(doc));

        // 5. Materials. A document carries legacy materials and render materials
        //    at the same time, and a single purge removes both, so the count
        //    has to include both groups.
        int legacyMaterialIndex = doc.Materials.Add();
        pass &= Check("seeded a legacy material", legacyMaterialIndex >= 0);

        // A render material is added next to the legacy one, so the single Materials purge has to
        // count both.
        RenderMaterial renderMaterial = RenderMaterial.CreateBasicMaterial(new Material(), doc);
        bool renderMaterialAdded = renderMaterial != null && doc.RenderMaterials.Add(renderMaterial);
        pass &= Check("seeded a render material", renderMaterialAdded);

        // Counted right before the purge so that the drop is the number of render materials this
        // purge removed.
        int renderMaterialsBefore    = doc.RenderMaterials.Count;
        PurgeStatistics materialStats = doc.Purge(PurgeFilter.Materials);

        int reported = materialStats.PurgedCount(PurgeFilter.Materials);
        int removed  = renderMaterialsBefore - doc.RenderMaterials.Count;
        RhinoApp.WriteLine("    (info) reported {0}, render material list dropped by {1}", reported, removed);

        pass &= Check("render material was removed", removed == 1);
        pass &= Check(string.Format("Materials reported {0}, expected 2 (legacy + RDK)", reported),
            reported == 2);
        // The total matching the Materials count shows the filtered purge touched no other type.
        pass &= Check("Materials purge reported nothing else",
            materialStats.TotalPurgedCount == reported);

        pass &= Check("nothing left to purge after materials", PurgeUntilClean(doc));

        // 6. Filter isolation. A single-filter purge emits a true zero for every
        //    other type, and that zero has to describe the table.
        pass &= Check("seeded one of each type (isolation pass)", SeedOneOfEach(doc, "b"));

        // The linetype seeded in pass "b" is still purgeable here, which is what lets the
        // Layers-only and None purges show they leave it alone.
        int linetypesBeforeSolo = doc.Linetypes.ActiveCount;

        PurgeStatistics layersOnly = doc.Purge(PurgeFilter.Layers);
        pass &= Check("single-filter reported 1 layer",
            layersOnly.PurgedCount(PurgeFilter.Layers) == 1);
        pass &= Check("single-filter total is just the layer",
            layersOnly.TotalPurgedCount == 1);
        pass &= Check("single-filter left linetypes alone",
            layersOnly.PurgedCount(PurgeFilter.Linetypes) == 0
            && doc.Linetypes.ActiveCount == linetypesBeforeSolo);

        // An empty filter must mean "remove nothing and report nothing", even
        // when there is purgeable content, and must not move the document.
        PurgeStatistics none = doc.Purge(PurgeFilter.None);
        pass &= Check("PurgeFilter.None reports 0 with purgeable content present",
            none.TotalPurgedCount == 0);
        pass &= Check("PurgeFilter.None left the linetype alone",
            doc.Linetypes.ActiveCount == linetypesBeforeSolo);

        // Leave the document as it was found: purge whatever the seeds left
        // that nothing references, and redraw.
        PurgeUntilClean(doc);
        // Purged items may still be on screen until the views redraw.
        doc.Views.Redraw();

        RhinoApp.WriteLine("{0}: {1}", EnglishName, pass ? "ALL PASS" : "FAILED");
        return pass ? Result.Success : Result.Failure;
    }
}
