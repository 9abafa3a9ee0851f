// Stand-in for the host's analysis display modes: a registry of modes by id, with the built-in
// ones; objects keep which modes are on. Nothing is drawn.
using System;
using System.Collections.Generic;

namespace Rhino.Display
{
  public abstract class VisualAnalysisMode
  {
    public static Guid RhinoZebraStripeAnalysisModeId => new Guid("0CCB3BDF-D4BD-4dcc-8CDD-4F3D49A4EC1D");
    public static Guid RhinoEmapAnalysisModeId => new Guid("DB6E2C0C-8F3D-4b1b-A8C8-1A2C2B2C47D4");
    public static Guid RhinoCurvatureColorAnalyisModeId => new Guid("639E9144-1C1A-4bba-8248-D330F50D7B69");
    public static Guid RhinoCurvatureGraphAnalysisModeId => new Guid("DF59A9CF-E0B5-4e08-9C3B-2A15A7E7E7B2");
    public static Guid RhinoDraftAngleAnalysisModeId => new Guid("F08463F4-22E2-4cf1-B810-F01925446D71");
    public static Guid RhinoThicknessAnalysisModeId => new Guid("7A4E5A8D-4E2F-4C4A-9B2A-2C7B0C5C3A11");
    public static Guid RhinoDirectionAnalysisModeId => new Guid("A9A33BE9-1C3B-4D83-9D6C-2F6D4C7B8E21");
    public static Guid RhinoEdgeAnalysisModeId => new Guid("197B765D-CDE3-4c60-8C2E-B1C3AA0F4B18");
    public static Guid RhinoEndAnalysisModeId => new Guid("A3A0C5C2-6A10-4C4E-8C7A-6B7C1E5F2D33");
    public static Guid RhinoEdgeContinuityAlalysisModeId => new Guid("B1C2D3E4-5F60-4718-8293-A4B5C6D7E8F9");

    static readonly Dictionary<Guid, VisualAnalysisMode> s_modes = new Dictionary<Guid, VisualAnalysisMode>();

    public virtual Guid Id => GetType().GUID;
    public abstract string Name { get; }
    public virtual AnalysisStyle Style => AnalysisStyle.FalseColor;
    /// <summary>By default curves, breps, extrusions and meshes take a mode; points and SubDs do not.</summary>
    public virtual bool ObjectSupportsAnalysisMode(DocObjects.RhinoObject obj) { return !(obj is DocObjects.PointObject) && !(obj is DocObjects.SubDObject); }
    public virtual bool ShowIsoCurves => false;
    protected virtual void UpdateVertexColors(DocObjects.RhinoObject obj, Geometry.Mesh[] meshes) { }
    /// <summary>Draws the curve object: by default through DrawNurbsCurve with its NURBS form.</summary>
    protected virtual void DrawCurveObject(DocObjects.CurveObject curve, DisplayPipeline pipeline)
    {
      var nurbs = curve.CurveGeometry?.ToNurbsCurve();
      if (nurbs != null) DrawNurbsCurve(curve, nurbs, pipeline);
    }
    protected virtual void DrawNurbsCurve(DocObjects.RhinoObject obj, Geometry.NurbsCurve curve, DisplayPipeline pipeline) { }
    protected virtual void DrawExtrusionObject(DocObjects.ExtrusionObject extrusion, DisplayPipeline pipeline) { }
    protected virtual void DrawSubDObject(DocObjects.SubDObject subd, DisplayPipeline pipeline) { }
    /// <summary>Lets the mode change the display attributes an object in it is drawn with.</summary>
    protected virtual void SetUpDisplayAttributes(DocObjects.RhinoObject obj, DisplayPipelineAttributes attributes) { }

    /// <summary>
    /// The analysis part of a draw pass: each visible object in a mode has the mode set up its
    /// attributes and draw it. A mode that throws is passed over, and drawing goes on.
    /// </summary>
    internal static void DrawAnalysisModes(RhinoDoc doc, DisplayPipeline pipeline)
    {
      if (doc == null) return;
      foreach (var obj in doc.Objects)
      {
        if (obj.IsDeleted || obj.IsHidden || !obj.InVisualAnalysisMode()) continue;
        foreach (var mode in new List<VisualAnalysisMode>(s_modes.Values))
        {
          if (!obj.InVisualAnalysisMode(mode)) continue;
          try
          {
            mode.SetUpDisplayAttributes(obj, new DisplayPipelineAttributes());
            switch (obj)
            {
              case DocObjects.CurveObject c: mode.DrawCurveObject(c, pipeline); break;
              case DocObjects.ExtrusionObject e: mode.DrawExtrusionObject(e, pipeline); break;
              case DocObjects.SubDObject s: mode.DrawSubDObject(s, pipeline); break;
              case DocObjects.BrepObject b: mode.DrawBrepObject(b, pipeline); break;
              case DocObjects.MeshObject m: mode.DrawMeshObject(m, pipeline); break;
              case DocObjects.PointObject p: mode.DrawPointObject(p, pipeline); break;
            }
          }
          catch (Exception) { }
        }
      }
    }
    protected virtual void DrawMeshObject(DocObjects.MeshObject mesh, DisplayPipeline pipeline) { }
    protected virtual void DrawBrepObject(DocObjects.BrepObject brep, DisplayPipeline pipeline) { }
    protected virtual void DrawPointObject(DocObjects.PointObject point, DisplayPipeline pipeline) { }

    sealed class BuiltIn : VisualAnalysisMode
    {
      readonly Guid m_id; readonly string m_name;
      public BuiltIn(Guid id, string name) { m_id = id; m_name = name; }
      public override Guid Id => m_id;
      public override string Name => m_name;
    }

    static VisualAnalysisMode()
    {
      foreach (var (id, name) in new[]
      {
        (RhinoZebraStripeAnalysisModeId, "Zebra"), (RhinoEmapAnalysisModeId, "Emap"), (RhinoCurvatureColorAnalyisModeId, "Curvature"),
        (RhinoCurvatureGraphAnalysisModeId, "Curvature graph"), (RhinoDraftAngleAnalysisModeId, "Draft angle"), (RhinoThicknessAnalysisModeId, "Thickness"),
        (RhinoDirectionAnalysisModeId, "Direction"), (RhinoEdgeAnalysisModeId, "Edge"), (RhinoEndAnalysisModeId, "End"),
        (RhinoEdgeContinuityAlalysisModeId, "Edge continuity")
      })
        s_modes[id] = new BuiltIn(id, name);
    }

    /// <summary>Whether the mode's own options are offered (the panels here stand for them).</summary>
    public bool UserInterfaceEnabled { get; private set; } = true;
    public void EnableUserInterface(bool enable) { UserInterfaceEnabled = enable; }
    public static VisualAnalysisMode Find(Guid id) { s_modes.TryGetValue(id, out var m); return m; }
    public static VisualAnalysisMode Find(Type t) { return Find(t.GUID); }
    public static VisualAnalysisMode Register(Type customAnalysisModeType)
    {
      var existing = Find(customAnalysisModeType.GUID);
      if (existing != null) return existing;
      var mode = (VisualAnalysisMode)Activator.CreateInstance(customAnalysisModeType);
      s_modes[mode.Id] = mode;
      return mode;
    }
    /// <summary>Rebuilds the analysis meshes of the objects in the mode: nothing to rebuild here.</summary>
    public static void AdjustAnalysisMeshes(RhinoDoc doc, Guid analysisModeId) { }

    /// <summary>What the edge continuity display shows.</summary>
    public enum EdgeContinuityMode
    {
      Distance = 0,
      Tangency = 1,
      Curvature = 2
    }
    static double s_curv_min = 0, s_curv_max = 1;
    public static void SetCurvatureColorRange(double min, double max) { s_curv_min = min; s_curv_max = max; }
    public static Geometry.Interval CurvatureColorAutoRange() { return new Geometry.Interval(s_curv_min, s_curv_max); }
    public static Geometry.Interval CurvatureColorMaxRange() { return new Geometry.Interval(s_curv_min, s_curv_max); }

    public enum AnalysisStyle
    {
      Wireframe = 1,
      Texture = 2,
      FalseColor = 4
    }
  }
}
