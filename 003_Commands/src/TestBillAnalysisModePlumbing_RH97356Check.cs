using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;

/// <summary>
/// A visual analysis mode that overrides only its name and style, so the base
/// class answers whether an object is supported.
/// </summary>
[Guid("0C1E4B5A-9D3F-4A21-8B6C-2E7F5A9D1C34")]
public class Rh97356DefaultsAnalysisMode : VisualAnalysisMode
{
    public override string Name
    {
        get { return "Rh97356Defaults"; }
    }

    public override AnalysisStyle Style
    {
        get { return AnalysisStyle.Wireframe; }
    }
}

/// <summary>
/// A visual analysis mode that records which of its overrides the display
/// pipeline invokes.
///
/// <para>The counters are static so the command can read them back after the
/// view has been redrawn.</para>
/// </summary>
[Guid("1F2A6C7B-4E8D-4C93-A5B1-7D3C8E2F6B45")]
public class Rh97356DrawAnalysisMode : VisualAnalysisMode
{
    /// <summary>
    /// These counters are static because the pipeline works on the registered instance, and the
    /// command only has the type to read them back through.
    /// </summary>
    public static int NurbsCurveCalls;
    public static int ExtrusionCalls;
    public static int SubDCalls;
    public static int SetUpAttributesCalls;

    public override string Name
    {
        get { return "Rh97356Draw"; }
    }

    public override AnalysisStyle Style
    {
        get { return AnalysisStyle.Wireframe; }
    }

    public static void ResetCounts()
    {
        NurbsCurveCalls = 0;
        ExtrusionCalls = 0;
        SubDCalls = 0;
        SetUpAttributesCalls = 0;
    }

    /// <summary>
    /// Accepting every object means the counts depend only on which objects the mode is enabled on.
    /// </summary>
    public override bool ObjectSupportsAnalysisMode(RhinoObject obj)
    {
        // Accepts every object, so the pipeline offers it all of them.
        return true;
    }

    protected override void DrawNurbsCurve(RhinoObject obj, NurbsCurve curve, DisplayPipeline pipeline)
    {
        NurbsCurveCalls++;
    }

    protected override void DrawExtrusionObject(ExtrusionObject extrusion, DisplayPipeline pipeline)
    {
        ExtrusionCalls++;
    }

    protected override void DrawSubDObject(SubDObject subd, DisplayPipeline pipeline)
    {
        SubDCalls++;
    }

    protected override void SetUpDisplayAttributes(RhinoObject obj, DisplayPipelineAttributes attributes)
    {
        SetUpAttributesCalls++;
    }
}

/// <summary>
/// A mode whose attribute override throws on every call. An override running
/// in the display pipeline must not take the process down with it, so the
/// exception has to be contained and the pipeline has to keep going.
/// </summary>
[Guid("6B4D8E1C-2A57-4F60-9C38-5E1B7A4D9F82")]
public class Rh97356ThrowingAnalysisMode : VisualAnalysisMode
{
    public static int ThrowCount;

    public override string Name
    {
        get { return "Rh97356Throwing"; }
    }

    public override AnalysisStyle Style
    {
        get { return AnalysisStyle.Wireframe; }
    }

    public static void ResetCounts()
    {
        ThrowCount = 0;
    }

    protected override void SetUpDisplayAttributes(RhinoObject obj, DisplayPipelineAttributes attributes)
    {
        ThrowCount++;
        // The throw happens after the count goes up, so ThrowCount shows how many calls reached
        // this override.
        throw new InvalidOperationException("RH-97356: deliberate throw from SetUpDisplayAttributes");
    }
}

/// <summary>
/// Verification command for visual analysis modes: which objects the base class
/// supports, whether the pipeline reaches the managed draw overrides, and whether
/// a throwing override is contained.
///
/// The test drives the pipeline through <see cref="RhinoView.CaptureToBitmap()"/>.
/// </summary>
[CommandStyle(Style.Hidden)]
public class TestBillAnalysisModePlumbing : Command
{
    public override string EnglishName => "TestBillAnalysisModePlumbing";

    private static bool Check(string name, bool pass)
    {
        RhinoApp.WriteLine("  {0} -> {1}", name, pass ? "PASS" : "FAIL");
        return pass;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
        RhinoApp.WriteLine("{0}:", EnglishName);

        RhinoView view = doc.Views.ActiveView;
        // The analysis overrides only run when a view is drawn, so without an active view nothing
        // can be tested.
        if (view == null)
        {
            RhinoApp.WriteLine("  no active view - this test needs one to force a draw.");
            return Result.Failure;
        }

        // Register is given a type and returns the instance the pipeline will use; null means
        // registration failed.
        VisualAnalysisMode defaultsMode = VisualAnalysisMode.Register(typeof(Rh97356DefaultsAnalysisMode));
        VisualAnalysisMode drawMode = VisualAnalysisMode.Register(typeof(Rh97356DrawAnalysisMode));
        bool pass = Check("both modes registered", defaultsMode != null && drawMode != null);
        if (!pass)
            return Result.Failure;

        // Objects added for this test must not survive it.
        List<Guid> added = new List<Guid>();

        try
        {
            // One of each object the pipeline distinguishes: a curve, a surface
            // object (brep), an extrusion, a mesh, a subd and a point.
            Guid curveId = doc.Objects.AddCurve(new Circle(new Plane(new Point3d(0, 0, 0), Vector3d.ZAxis), 2.0).ToNurbsCurve());
            Guid brepId = doc.Objects.AddBrep(Brep.CreateFromBox(new BoundingBox(
                new Point3d(6, -2, -2), new Point3d(10, 2, 2))));
            Guid extrusionId = doc.Objects.AddExtrusion(Extrusion.Create(
                new Circle(new Plane(new Point3d(16, 0, -2), Vector3d.ZAxis), 2.0).ToNurbsCurve(), 4.0, true));
            Guid meshId = doc.Objects.AddMesh(Mesh.CreateFromBox(new BoundingBox(
                new Point3d(22, -2, -2), new Point3d(26, 2, 2)), 2, 2, 2));
            Guid subdId = doc.Objects.AddSubD(SubD.CreateFromMesh(Mesh.CreateFromBox(new BoundingBox(
                new Point3d(32, -2, -2), new Point3d(36, 2, 2)), 2, 2, 2)));
            Guid pointId = doc.Objects.AddPoint(new Point3d(42, 0, 0));

            added.AddRange(new[] { curveId, brepId, extrusionId, meshId, subdId, pointId });

            RhinoObject curveObj = doc.Objects.FindId(curveId);
            RhinoObject brepObj = doc.Objects.FindId(brepId);
            RhinoObject extrusionObj = doc.Objects.FindId(extrusionId);
            RhinoObject meshObj = doc.Objects.FindId(meshId);
            RhinoObject subdObj = doc.Objects.FindId(subdId);
            RhinoObject pointObj = doc.Objects.FindId(pointId);

            pass &= Check("seeded curve, brep, extrusion, mesh, SubD and point",
                curveObj != null && brepObj != null && extrusionObj != null
                && meshObj != null && subdObj != null && pointObj != null);
            // Stops before the support checks, which would use a null object.
            if (!pass)
                return Result.Failure;

            // --- the support-query contract --------------------------------
            // This is what the pipeline consults before it will draw anything.
            pass &= Check("default accepts a curve", defaultsMode.ObjectSupportsAnalysisMode(curveObj));
            pass &= Check("default accepts a brep", defaultsMode.ObjectSupportsAnalysisMode(brepObj));
            pass &= Check("default accepts an extrusion", defaultsMode.ObjectSupportsAnalysisMode(extrusionObj));
            pass &= Check("default accepts a mesh", defaultsMode.ObjectSupportsAnalysisMode(meshObj));
            // A point and a SubD are expected to be rejected by the base class, while curves,
            // breps, extrusions and meshes are accepted.
            pass &= Check("default rejects a point", !defaultsMode.ObjectSupportsAnalysisMode(pointObj));
            pass &= Check("default rejects a SubD", !defaultsMode.ObjectSupportsAnalysisMode(subdObj));

            // --- enable the modes ------------------------------------------
            pass &= Check("enabling a mode that relies on the default",
                brepObj.EnableVisualAnalysisMode(defaultsMode, true));
            // Draw mode is enabled on exactly one curve, one extrusion and one SubD, so each draw
            // counter has a single object to come from.
            pass &= Check("draw mode enabled on curve, extrusion and SubD",
                curveObj.EnableVisualAnalysisMode(drawMode, true)
                && extrusionObj.EnableVisualAnalysisMode(drawMode, true)
                && subdObj.EnableVisualAnalysisMode(drawMode, true));

            // --- force a full draw ------------------------------------------
            // ZoomExtents puts the geometry in view; CaptureToBitmap redraws
            // the view through the display pipeline.
            view.ActiveViewport.ZoomExtents();
            // Reset after enabling and zooming, so the counts only cover the captures below.
            Rh97356DrawAnalysisMode.ResetCounts();

            // Two captures in a row, so a call that only happens on a later frame is still
            // counted.
            for (int pass_number = 1; pass_number <= 2; pass_number++)
            {
                using (Bitmap frame = view.CaptureToBitmap())
                {
                    pass &= Check("viewport captured (pass " + pass_number + ")", frame != null);
                }
            }

            // --- the managed overrides were actually reached ----------------
            pass &= Check("DrawNurbsCurve reached through DrawCurveObject's default",
                Rh97356DrawAnalysisMode.NurbsCurveCalls > 0);
            pass &= Check("DrawExtrusionObject reached",
                Rh97356DrawAnalysisMode.ExtrusionCalls > 0);
            pass &= Check("DrawSubDObject reached (cross-DLL dynamic_cast to CRhVisualAnalysisModeEx)",
                Rh97356DrawAnalysisMode.SubDCalls > 0);
            RhinoApp.WriteLine(string.Format("  call counts: DrawNurbsCurve={0} DrawExtrusionObject={1} DrawSubDObject={2} SetUpDisplayAttributes={3}",
                Rh97356DrawAnalysisMode.NurbsCurveCalls, Rh97356DrawAnalysisMode.ExtrusionCalls,
                Rh97356DrawAnalysisMode.SubDCalls, Rh97356DrawAnalysisMode.SetUpAttributesCalls));
            pass &= Check("SetUpDisplayAttributes reached",
                Rh97356DrawAnalysisMode.SetUpAttributesCalls > 0);

            // --- an overriding mode that throws must be contained ----------
            // Register a second mode whose attribute override throws, enable it
            // on the mesh, and capture again with the first mode still enabled.
            VisualAnalysisMode throwingMode = VisualAnalysisMode.Register(typeof(Rh97356ThrowingAnalysisMode));
            pass &= Check("throwing mode registered and enabled on the mesh",
                throwingMode != null && meshObj.EnableVisualAnalysisMode(throwingMode, true));
            // Both counters are reset so that the after-throw checks only count the captures taken
            // while the throwing mode is on.
            Rh97356ThrowingAnalysisMode.ResetCounts();
            Rh97356DrawAnalysisMode.ResetCounts();

            // Three captures, so the pipeline has to get through the throw more than once and keep
            // drawing.
            for (int pass_number = 1; pass_number <= 3; pass_number++)
            {
                using (Bitmap frame = view.CaptureToBitmap())
                {
                    pass &= Check("captured with a throwing override (pass " + pass_number + ")", frame != null);
                }
            }

            pass &= Check("the throwing override really ran", Rh97356ThrowingAnalysisMode.ThrowCount > 0);
            // Counts that keep climbing after the throws show the pipeline carried on past the
            // failing override and reached the other mode.
            pass &= Check("pipeline still driving managed modes after the throw",
                Rh97356DrawAnalysisMode.ExtrusionCalls > 0 && Rh97356DrawAnalysisMode.SubDCalls > 0);
            RhinoApp.WriteLine("  after {0} throws: DrawExtrusionObject={1} DrawSubDObject={2}",
                Rh97356ThrowingAnalysisMode.ThrowCount,
                Rh97356DrawAnalysisMode.ExtrusionCalls, Rh97356DrawAnalysisMode.SubDCalls);
        }
        finally
        {
            foreach (Guid id in added)
            {
                // Empty ids are skipped, since an Add call returns Guid.Empty when it adds
                // nothing.
                if (Guid.Empty != id)
                    doc.Objects.Delete(id, true);
            }
            doc.Views.Redraw();
        }

        RhinoApp.WriteLine("{0}: {1}", EnglishName, pass ? "ALL PASS" : "FAILED");
        return pass ? Result.Success : Result.Failure;
    }
}
