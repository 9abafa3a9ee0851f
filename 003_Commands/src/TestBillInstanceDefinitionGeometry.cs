/*
 * Round-trips block definitions through 3dm files in a temporary folder and checks which
 * properties survive the trip. One headless document writes an embedded block, a second writes a
 * plain curve file for a linked block to point at, and a third builds a block, relinks it to that
 * curve file, sets its layer style and nested-link flag, and writes it out. The third step needs
 * the curve file to exist, so the order of the three documents matters. Each written file is read
 * back with File3dm, its definition is found by name, and its properties are compared with the
 * expected values.
 */
using System;
using System.IO;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;

[CommandStyle(Style.Hidden)]
public class TestBillInstanceDefinitionGeometry : Command
{
    public override string EnglishName => "TestBillInstanceDefinitionGeometry";

    /// <summary>
    /// Prints one PASS or FAIL line and returns the condition, so callers can fold it into their
    /// running result with &amp;=.
    /// </summary>
    private static bool Check(string name, bool pass)
    {
        RhinoApp.WriteLine("  {0} -> {1}", name, pass ? "PASS" : "FAIL");
        return pass;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
        RhinoApp.WriteLine("{0}:", EnglishName);

        // All three files live in one folder under the temp path, and the finally block removes
        // that folder with everything in it.
        string dir = Path.Combine(Path.GetTempPath(), "TestBillIdefGeom");
        string staticFile  = Path.Combine(dir, "source_block.3dm");
        string embeddedFile = Path.Combine(dir, "embedded_master.3dm");
        string linkedFile   = Path.Combine(dir, "linked_master.3dm");

        // ok starts true and is only ever and-ed with check results, so a single failed check
        // fails the command while the remaining checks still run and print.
        bool ok = true;
        try
        {
            Directory.CreateDirectory(dir);

            using (RhinoDoc headless = RhinoDoc.CreateHeadless(null))
            {
                // Without a headless document there is nothing to test, so the command stops here;
                // the finally block still removes the folder.
                if (headless == null) { Check("create headless doc", false); return Result.Failure; }
                NurbsCurve c = new Line(new Point3d(0, 0, 0), new Point3d(5, 0, 0)).ToNurbsCurve();
                // The block has its base point at the origin and holds one line from (0,0,0) to
                // (5,0,0); the check treats any index below 0 as failure.
                int srcIdx = headless.InstanceDefinitions.Add("StaticBlock", "an embedded block",
                    Point3d.Origin, new GeometryBase[] { c });
                ok &= Check("created embedded idef", srcIdx >= 0);
                ok &= Check("wrote embedded master", headless.WriteFile(embeddedFile, new FileWriteOptions()));
            }

            // Need a source file the linked block can point at. Write a real 3dm so the
            // round trip leaves it resolvable.
            using (RhinoDoc source = RhinoDoc.CreateHeadless(null))
            {
                NurbsCurve c = new Line(new Point3d(0, 0, 0), new Point3d(0, 7, 0)).ToNurbsCurve();
                source.Objects.AddCurve(c);
                ok &= Check("wrote linked source file", source.WriteFile(staticFile, new FileWriteOptions()));
            }

            // --- embedded block, read back ----------------------------------
            using (File3dm m = File3dm.Read(embeddedFile))
            {
                // A null lookup is recorded as one failed check, so the property checks below
                // never run against null.
                InstanceDefinitionGeometry idef = m.AllInstanceDefinitions.FindName("StaticBlock");
                if (idef == null)
                {
                    ok &= Check("found embedded idef in File3dm", false);
                }
                else
                {
                    // A block created with geometry and never relinked is expected to read back as
                    // static and not linked, with no source archive, no layer style and the
                    // nested-link skip flag clear.
                    ok &= Check("embedded UpdateType == Static", idef.UpdateType == InstanceDefinitionUpdateType.Static);
                    ok &= Check("embedded IsLinkedType == false", idef.IsLinkedType == false);
                    ok &= Check("embedded SourceArchive empty", string.IsNullOrEmpty(idef.SourceArchive));
                    ok &= Check("embedded LayerStyle == None", idef.LayerStyle == InstanceDefinitionLayerStyle.None);
                    ok &= Check("embedded SkipNestedLinkedDefinitions == false", idef.SkipNestedLinkedDefinitions == false);
                    // The unit system is only printed, not checked.
                    RhinoApp.WriteLine("    (info) embedded UnitSystem = {0}", idef.UnitSystem);
                }
            }

            // --- linked block, built through the doc-side API ---------------
            using (RhinoDoc doc2 = RhinoDoc.CreateHeadless(null))
            {
                NurbsCurve c = new Line(new Point3d(0, 0, 0), new Point3d(0, 7, 0)).ToNurbsCurve();
                // The block starts with its own line geometry and becomes a linked block only
                // through the ModifySourceArchive call below.
                int idx = doc2.InstanceDefinitions.Add("LinkedBlock", "a linked block",
                    Point3d.Origin, new GeometryBase[] { c });
                ok &= Check("created idef to link", idx >= 0);

                bool mod;
                // The reference is built from the curve file written earlier, and the using block
                // disposes it once ModifySourceArchive returns.
                using (FileReference file = FileReference.CreateFromFullPath(staticFile))
                    mod = doc2.InstanceDefinitions.ModifySourceArchive(idx, file, InstanceDefinitionUpdateType.Linked, true);
                ok &= Check("ModifySourceArchive -> Linked", mod);

                // Layer style and the nested-link flag are set after the relink and before the
                // write, so the read-back shows whether the file keeps them.
                InstanceDefinition idef = doc2.InstanceDefinitions[idx];
                idef.LayerStyle = InstanceDefinitionLayerStyle.Reference;
                idef.SkipNestedLinkedDefinitions = true;
                ok &= Check("doc-side UpdateType == Linked", idef.UpdateType == InstanceDefinitionUpdateType.Linked);
                ok &= Check("wrote linked master", doc2.WriteFile(linkedFile, new FileWriteOptions()));
            }

            using (File3dm m = File3dm.Read(linkedFile))
            {
                InstanceDefinitionGeometry idef = m.AllInstanceDefinitions.FindName("LinkedBlock");
                if (idef == null)
                {
                    ok &= Check("found linked idef in File3dm", false);
                }
                else
                {
                    ok &= Check("linked UpdateType == Linked", idef.UpdateType == InstanceDefinitionUpdateType.Linked);
                    ok &= Check("linked IsLinkedType == true", idef.IsLinkedType == true);
                    // Only the file name is compared, ignoring case, so the check does not depend
                    // on which folder the stored path names; a stored path ending in
                    // Source_Block.3dm would still pass.
                    ok &= Check("linked SourceArchive points at source file",
                        !string.IsNullOrEmpty(idef.SourceArchive)
                        && string.Equals(Path.GetFileName(idef.SourceArchive), "source_block.3dm", StringComparison.OrdinalIgnoreCase));
                    ok &= Check("linked LayerStyle == Reference", idef.LayerStyle == InstanceDefinitionLayerStyle.Reference);
                    ok &= Check("linked SkipNestedLinkedDefinitions == true", idef.SkipNestedLinkedDefinitions);
                    // Full and relative source paths are printed for inspection only.
                    RhinoApp.WriteLine("    (info) linked SourceArchive = '{0}'", idef.SourceArchive);
                    RhinoApp.WriteLine("    (info) linked RelativePath = '{0}'", idef.SourceArchiveRelativePath);
                }
            }
        }
        finally
        {
            // Any exception during cleanup is swallowed, so a locked or missing file cannot turn
            // the command's result into an error.
            try { if (Directory.Exists(dir)) Directory.Delete(dir, true); } catch { }
        }

        RhinoApp.WriteLine("{0}: {1}", EnglishName, ok ? "ALL PASS" : "FAILED");
        return ok ? Result.Success : Result.Failure;
    }
}
