/*
 * Builds a Grasshopper component that fits a variational patch Brep to boundary edges and wire
 * curves, with optional internal point and curve constraints. GetInstance reads and checks every
 * input in the order of the inputs array, fills in defaults and packs the constraint lists and a
 * Brep.VariationalPatchSettings into an Instance. ComputeInstance hands that Instance to
 * Brep.CreateVariationalPatch and stores the patch and result object back on it. SetInstance then
 * writes the patch and the continuity flags, or reports the solver's error. The three overrides
 * share per-solution state only through the Instance they return or receive, and a null Instance
 * means the later stages do nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using GH_IO.Serialization;
using Rhino;
using Rhino.Collections;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Geometry.Collections;
using IOComponents.Properties;


namespace IOComponents.SurfaceComponents
{
  public class ContinuousPatchComponent : ZuiComponentParallel<ContinuousPatchComponent.Instance>
  {
    /// <summary>
    /// GetInstance reads these by walking the array with an incrementing index and asks for a fixed
    /// value type at each step. Reordering, inserting or removing an entry therefore shifts every
    /// later read onto the wrong parameter.
    /// </summary>
    private static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
        new ParamDefinition(new Param_Curve() { Name = "Edges", NickName = "E", Description = "Brep edges and wire curves that are part of the patch boundary.", Access = GH_ParamAccess.list }, ParamRelevance.Binding),
        new ParamDefinition(new Param_Integer() { Name = "Continuities", NickName = "Ec", Description = "Continuities of the edge curves (0: G0, 1: G1, 2: G2)", Access = GH_ParamAccess.list }.SetDefaultValue(1)),
        new ParamDefinition(new Param_Geometry() { Name = "Constraints", NickName = "C", Description = "Internal constraints (curves, points, meshes, pointclouds) that are not part of the patch boundary.", Optional = true, Access = GH_ParamAccess.list }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Integer() { Name = "Method", NickName = "M", Description = "Parameter domain method. (0: Projected; 1: Molded; 2: Untrimmed; 3: MultiBlend)." }.SetDefaultValue(1)),
        new ParamDefinition(new Param_Number() { Name = "Stiffness", NickName = "S", Description = "Stiffness of the patch. Higher values give flatter results.", Minimum = 0.0, Maximum = 1.0, Validate=Param_Number.Validator.Error }.SetDefaultValue(0.0)),
        new ParamDefinition(new Param_Integer() { Name = "Refinements", NickName = "R", Description = "Maximum number of refinements." }.SetDefaultValue(7)),
        new ParamDefinition(new Param_Integer() { Name = "Degree", NickName = "D", Description = "Surface degree.", Optional = true }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Integer() { Name = "Span U", NickName = "Su", Description = "Initial number of surface U-spans.", Optional = true }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Integer() { Name = "Span V", NickName = "Sv", Description = "Initial number of surface V-spans.", Optional = true }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Number() { Name = "UV Rotation", NickName = "Ruv", Description = "Rotation angle of the UV domain.", Optional = true, AngleParameter = true, UseDegrees = true}, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Surface() { Name = "Starting Surface", NickName = "Ss", Description = "Optional initial surface. Input curves are projected to this initial surface to get a UV parameterization.", Optional = true }, ParamRelevance.Tertiary),
        new ParamDefinition(new Param_Boolean() { Name = "Preserve Edges", NickName = "Pe", Description = "Preserve the edges of the initial surface.", Optional = true }, ParamRelevance.Tertiary),
        new ParamDefinition(new Param_Number() { Name = "Tolerance", NickName = "T", Description = "Absolute tolerance.", Optional = true, Minimum = 0.0, Validate=Param_Number.Validator.Error }, ParamRelevance.Quarternary),
        new ParamDefinition(new Param_Number() { Name = "Angle Tolerance", NickName = "At", Description = "Angle tolerance.", Optional = true, AngleParameter = true, UseDegrees = true, Minimum = 0.0, Maximum = 0.25, Validate=Param_Number.Validator.Error }, ParamRelevance.Quarternary),
        new ParamDefinition(new Param_Number() { Name = "Curvature Tolerance", NickName = "Ct", Description = "Curvature value considered to be flat." + Environment.NewLine + "Relative curvature tolerance is used, which will give a possibly large relative difference between two very small values that can both be considered flat.", Optional = true, Minimum = 0.0, Validate=Param_Number.Validator.Error }, ParamRelevance.Quarternary),
        new ParamDefinition(new Param_Number() { Name = "Relative Curve Tolerance", NickName = "Rct", Description = "Relative curvature tolerance [0..1].", Optional = true, Minimum = 0.0, Maximum = 1.0, Validate=Param_Number.Validator.Error}, ParamRelevance.Quarternary),
        new ParamDefinition(new Param_Number() { Name = "Internal Tolerance", NickName = "It", Description = "Positional tolerance for internal curves.", Optional = true, Minimum = 0.0, Validate=Param_Number.Validator.Error }, ParamRelevance.Quarternary),
    };

    /// <summary>
    /// SetInstance writes outputs by incrementing an index in this order: Patch, then the G0, G1,
    /// G2 and internal flags. Reordering the array would send result flags to the wrong outputs.
    /// </summary>
    private static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
        new ParamDefinition(new Param_Brep() { Name = "Patch", NickName = "P", Description = "Patch result" }),
        new ParamDefinition(new Param_Boolean() { Name = "Position", NickName = "G0", Description = "Positional continuity tolerance met"}, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Boolean() { Name = "Tangent", NickName = "G1", Description = "Tangent continuity tolerance met" }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Boolean() { Name = "Curvature", NickName = "G2", Description = "Curvature continuity tolerance met" }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Boolean() { Name = "Internal", NickName = "I", Description = "Internal tolerance met" }, ParamRelevance.Secondary),
    };

    /// <summary>
    /// Holds one solution's constraints and settings, plus the Patch and Result that
    /// ComputeInstance fills in. Patch and Result stay unset until then.
    /// </summary>
    public class Instance
    {
      public Brep.VariationalPatchSettings Settings;
      public IEnumerable<Brep.CurveConstraint> Edges;
      public IEnumerable<Brep.CurveConstraint> InternalCurves;
      public IEnumerable<Brep.PointConstraint> InternalPoints;
      public Brep Patch;
      /// <summary>
      /// Assigned through the out argument of CreateVariationalPatch, so it can carry a warning or
      /// error text even when no patch is produced.
      /// </summary>
      public Brep.VariationalPatchResult Result;
    }

    public ContinuousPatchComponent()
      : base("Continuous Patch", "CPatch",
        "Creates a G0/G1/G2 continuous patch",
        "Surface", "Freeform")
    {
    }
    public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;
    public override Guid ComponentGuid => new Guid("{078E89E9-61EC-4812-BD9A-9B552CF22349}");
    protected override System.Drawing.Bitmap Icon => Resources.FillSrf_24x24;
    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// Looks each parameter up by name, so a removed or retyped input is skipped silently. The
    /// named values are cleared before they are added, so repeated maintenance calls do not pile up
    /// duplicate entries.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();
      int index = Params.IndexOfInputParam("Continuities");
      if (index >= 0) 
        if (Params.Input[index] is Param_Integer param)
        {
          param.ClearNamedValues();
          param.AddNamedValue("G0 - Position", 0);
          param.AddNamedValue("G1 - Tangent", 1);
          param.AddNamedValue("G2 - Curvature", 2);
        }
      index = Params.IndexOfInputParam("Method");
      if (index >= 0)
        if (Params.Input[index] is Param_Integer param)
        {
          param.ClearNamedValues();
          param.AddNamedValue("Projected", (int)RhinoVariationalDomain.Projected);
          param.AddNamedValue("Molded", (int)RhinoVariationalDomain.Molded);
          param.AddNamedValue("Untrimmed", (int)RhinoVariationalDomain.Untrimmed);
          param.AddNamedValue("MultiBlend", (int)RhinoVariationalDomain.MultiBlend);
        }
    }

    /// <summary>
    /// Returns null to skip the solution. This happens when there is no non-null edge, when a
    /// required read fails, or when the domain or degree is out of range.
    /// </summary>
    protected override Instance GetInstance(IGH_DataAccess DA)
    {
      int index = 0;

      // Edges
      TryGetDataList(DA, inputs[index++].Param.Name, out GH_Curve[] edges);
      // Null entries are tolerated here as long as at least one edge exists. Null edges are
      // dropped later when the constraints are built.
      if (!edges.Any(x => x is object)) return null;

      // Continuities
      TryGetDataList(DA, inputs[index++].Param.Name, out int[] continuities);

      // Constraints
      TryGetDataList(DA, inputs[index++].Param.Name, out IGH_GeometricGoo[] constraints);

      // Domain
      if (!TryGetData(DA, inputs[index++].Param.Name, out int? domain)) return null;
      // Enum.IsDefined rejects any integer that is not a member of RhinoVariationalDomain, so a
      // value such as 7 raises an error instead of producing a meaningless cast.
      RhinoVariationalDomain variationalDomain = RhinoVariationalDomain.Projected; // Default
      if (!Enum.IsDefined(typeof(RhinoVariationalDomain), domain.Value))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Domain {domain} not supported. Use 0 (Projected), 1 (Molded), 2 (Untrimmed) or 3 (Multi-Blend).");
        return null;
      }
      else variationalDomain = (RhinoVariationalDomain)domain;

      // Stiffness
      if (!TryGetData(DA, inputs[index++].Param.Name, out double? stiffness)) return null;
      // Raising to the fifth power keeps 0 and 1 fixed and compresses the middle, so an input of
      // 0.5 becomes 0.03125. Bending then gets 0.03125 and RocBending gets 0.96875.
      stiffness = Math.Pow(stiffness.Value, 5.0); // transform to same value as in legacy interaction

      // Refinements
      if (!TryGetData(DA, inputs[index++].Param.Name, out int? refinements)) return null;
      // Negative refinement counts are floored to 0, so the solver never receives a negative
      // maximum.
      if (refinements < 0) refinements = 0;

      // Degree
      if (!TryGetData(DA, inputs[index++].Param.Name, out int? degree))
        return null;
      else if (degree < 3 || degree > 5) 
      {
        // Lifted comparisons against null are false, so an empty optional Degree passes this check
        // and later becomes 5 through GetValueOrDefault(5).
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Degree {degree} not supported. Use a value between 3 and 5.");
        return null;
      };

      // U-Span
      if (!TryGetData(DA, inputs[index++].Param.Name, out int? spanU)) 
        return null;
      else if (spanU < 1 || spanU > 30)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "U-Spans should be in [1..30]. Value clamped to range.");
        // The value is clamped instead of rejected, so 40 becomes 30 and 0 becomes 1. A missing
        // value skips the check and later defaults to 1.
        spanU = RhinoMath.Clamp(spanU.Value, 1, 30);
      }

      // V-Span
      if (!TryGetData(DA, inputs[index++].Param.Name, out int? spanV)) 
        return null;
      else if (spanV < 1 || spanV > 30)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "V-Spans should be in [1..30], Value clamped to range.");
        // Same clamping as the U spans. A missing V value defaults to 1 when the settings are
        // built.
        spanV = RhinoMath.Clamp(spanV.Value, 1, 30);
      }

      // UV-Rotation
      if (!TryGetRadians(DA, inputs[index++].Param.Name, out double? uvRotation)) return null;

      // Initial Surface
      if (!TryGetData(DA, inputs[index++].Param.Name, out Surface initialSurface)) return null;

      // Preserve Edges
      if (!TryGetData(DA, inputs[index++].Param.Name, out bool? preserveEdges)) return null;

      // Tolerance
      if (!TryGetData(DA, inputs[index++].Param.Name, out double? tolerance)) return null;
      // When no tolerance is supplied, the document's absolute tolerance is used. Several later
      // defaults are derived from this value.
      if (!tolerance.HasValue) tolerance = DocumentTolerance();

      // Angle Tolerance
      if (!TryGetData(DA, inputs[index++].Param.Name, out double? angleTolerance)) return null;
      if (!angleTolerance.HasValue) angleTolerance = DocumentAngleTolerance();

      // Curvature Tolerance
      if (!TryGetData(DA, inputs[index++].Param.Name, out double? curvatureZeroTolerance)) return null;
      // A missing curvature-flat threshold falls back to the absolute tolerance, not to a separate
      // document value.
      if (!curvatureZeroTolerance.HasValue) curvatureZeroTolerance = tolerance;

      // Relative Curvature Tolerance
      if (!TryGetData(DA, inputs[index++].Param.Name, out double? curvatureRelativeTolerance)) return null;
      // A missing relative curvature tolerance defaults to 0.01, which is one percent on the
      // input's [0..1] scale.
      if (!curvatureRelativeTolerance.HasValue) curvatureRelativeTolerance = 0.01;

      // Internal Tolerance
      if (!TryGetData(DA, inputs[index++].Param.Name, out double? internalTolerance)) return null;
      // A missing internal tolerance defaults to ten times the absolute tolerance, so a tolerance
      // of 0.01 gives 0.1.
      if (!internalTolerance.HasValue) internalTolerance = 10.0 * tolerance;
      // Flooring at RhinoMath.ZeroTolerance means an input of 0, or a zero document tolerance,
      // still leaves a positive value.
      if (internalTolerance < RhinoMath.ZeroTolerance) internalTolerance = RhinoMath.ZeroTolerance; // Tolerance is never zero

      // Setup edge curve lists
      var edgeConstraints = new List<Brep.CurveConstraint>(EnumerableExtensions.ZipOrLast(edges, continuities,
        (e, c) => (e, continuity: (Continuity)(c + 1))).Select(x =>
        {
          // Each pair joins an edge with a continuity that was shifted up by one from the 0..2
          // input into the Continuity enum.
          var curve = x.e?.Value;
          // Only BrepEdges keep the requested continuity, because tangent or curvature matching
          // needs an adjacent face.
          if (curve is BrepEdge brepEdge) return new Brep.CurveConstraint(brepEdge, x.continuity);
          // Returning null here lets OfType below drop empty edge slots without breaking the
          // pairing of the remaining edges with their continuities.
          if (curve is null) return null;
          // Any wire curve with a continuity other than C0 is downgraded to C0, and a remark is
          // raised so the user sees the change.
          if (x.continuity != Continuity.C0_continuous)
            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "G0 continuity will be used for wire curve(s).");
          return new Brep.CurveConstraint(curve, Continuity.C0_continuous);
        })
        .OfType<Brep.CurveConstraint>());

      // Setup internal constraints lists
      var internalPoints = new List<Brep.PointConstraint>();
      // Both lists start empty and stay empty when no constraints are given, so the solver always
      // receives non-null collections.
      var internalCurves = new List<Brep.CurveConstraint>();
      AddConstraints(constraints, internalPoints, internalCurves);

      // Build instance
      var instance = new Instance
      {
        Edges = edgeConstraints,
        InternalCurves = internalCurves,
        InternalPoints = internalPoints,

        Settings = new Brep.VariationalPatchSettings
        {
          DegreeU = degree.GetValueOrDefault(5),
          DegreeV = degree.GetValueOrDefault(5),
          SpanCountU = spanU.GetValueOrDefault(1),
          SpanCountV = spanV.GetValueOrDefault(1),
          Stretching = 0.0, // StretchingStiffness always 0.0
          Bending = stiffness.Value,
          RocBending = 1.0 - stiffness.Value,
          Tolerance = tolerance.Value,
          AngleToleranceRadians = angleTolerance.Value,
          CurvatureZeroTolerance = curvatureZeroTolerance.Value,
          CurvatureRelativeTolerance = curvatureRelativeTolerance.Value,
          MaxRefinements = refinements.GetValueOrDefault(),
          Domain = variationalDomain,
          UVRotation = uvRotation.GetValueOrDefault(),
          InitialSurface = initialSurface,
          PreserveEdges = preserveEdges.GetValueOrDefault(),
        },
      };

      return instance;
    }

    protected override void ComputeInstance(Instance instance)
    {
      // A null Instance means GetInstance rejected the inputs, so the solver is not called.
      if (instance == null) return;
      // The patch and the result are written onto the same Instance that SetInstance later reads.
      // CancelToken lets a cancelled solution stop the computation.
      instance.Patch = Rhino.Geometry.Brep.CreateVariationalPatch(instance.Edges, instance.InternalCurves, instance.InternalPoints, instance.Settings,
        !UseTasks, CancelToken, out instance.Result);
    }

    protected override void SetInstance(IGH_DataAccess DA, Instance instance)
    {
      if (instance == null) return;

      // Outputs are written only when a patch exists. Without one, only the solver's error text,
      // if any, is reported.
      if (instance.Patch is object)
      {
        int index = 0;
        TrySetData(DA, outputs[index++].Param.Name, () => instance.Patch);
        TrySetData(DA, outputs[index++].Param.Name, () => instance.Result.G0);
        TrySetData(DA, outputs[index++].Param.Name, () => instance.Result.G1);
        TrySetData(DA, outputs[index++].Param.Name, () => instance.Result.G2);
        TrySetData(DA, outputs[index++].Param.Name, () => instance.Result.G0Int);

        // The warning is added after the outputs are set, so a patch that does not fully meet its
        // tolerances is still returned along with the warning.
        if (!string.IsNullOrEmpty(instance.Result?.Warning))
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, instance.Result.Warning);
      }
      else if (!string.IsNullOrEmpty(instance.Result?.Error)) AddRuntimeMessage(GH_RuntimeMessageLevel.Error, instance.Result.Error);
    }

    /// <summary>
    /// Flattens mixed geometry into point and curve constraints and appends to the lists it is
    /// given. A null input sequence adds nothing.
    /// </summary>
    private void AddConstraints(IEnumerable<IGH_GeometricGoo> constraints, IList<Brep.PointConstraint> points, IList<Brep.CurveConstraint> curves)
    {
      if (constraints == null) return;
      foreach (var constraint in constraints)
      {
        switch (constraint)
        {
          case GH_Point p: points.Add(new Brep.PointConstraint(p.Value)); break;
          // Each point of a cloud becomes its own point constraint, using only its location.
          case GH_PointCloud pc: foreach (var pci in pc.Value) points.Add(new Brep.PointConstraint(pci.Location)); break;
          // Mesh vertices become point constraints, and mesh faces are ignored. A mesh with n
          // vertices adds n points.
          case GH_Mesh m: foreach (var p in m.Value.Vertices.ToPoint3dArray()) points.Add(new Brep.PointConstraint(p)); break;
          case GH_Curve c: curves.Add(new Brep.CurveConstraint(c.Value)); break;
          // Groups are walked recursively, so nested groups contribute their points and curves to
          // the same two lists.
          case GH_GeometryGroup c: AddConstraints(c.Objects, points, curves); break; // retract from group
          case null: break;
          // Unsupported geometry is skipped with a warning instead of stopping the solution.
          default: AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, constraint.TypeName + " is not a valid as a patch constraint."); break;
        }
      }
    }
  }
}
