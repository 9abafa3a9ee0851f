/*
 * Builds or edits a Rhino aligned dimension from optional inputs and writes its parts back out.
 * SolveInstance reads each input by the name stored in the inputs array, in array order, and stops
 * without output if any read fails. When any input besides the dimension is supplied, missing
 * points and offset are taken from the incoming dimension. The dimension is then rebuilt in a
 * plane whose X axis runs from A to B, and style, settings overrides and text are reapplied. The
 * result is split into outputs whose order mirrors the inputs, with the offset measured the same
 * way it is read from an incoming dimension.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Annotations
{
  public sealed class Component_AlignedDimension : Component_Annotation
  {
    /// <summary>
    /// SolveInstance reads these by position into typed variables, so reordering entries here would
    /// hand a value to the wrong variable type.
    /// </summary>
    private static readonly ParamDefinition[] inputs = new[]
      {
        new ParamDefinition
          (new Param_LinearDimension
           {
             Name = "Aligned Dimension",
             NickName = "D",
             Description = "The Rhino aligned dimension",
             Optional = true
           }, ParamRelevance.Binding),
        new ParamDefinition
          (new Param_Plane
           {
             Name = "Plane",
             NickName = "P",
             Description = "Plane that this annotation lies on.",
             Optional = true,
             Hidden = true
           }, ParamRelevance.Primary),
        new ParamDefinition
          (new Param_Point
           {
             Name = "Point A",
             NickName = "A",
             Description = "First dimension point",
             Optional = true
           }, ParamRelevance.Binding),
        new ParamDefinition
          (new Param_Point
          {
            Name = "Point B",
            NickName = "B",
            Description = "Second dimension point",
            Optional = true
          }, ParamRelevance.Binding),
        new ParamDefinition
          (new Param_Number
          {
            Name = "Offset",
            NickName = "O",
            Description = "Offset for the base line.",
            Optional = true
          }, ParamRelevance.Binding),
        new ParamDefinition
          (new Param_String
           {
             Name = "Text Override",
             NickName = "T",
             Description = "Dimension text. If left empty the length of the dimension will be used.",
             Optional = true
           }, ParamRelevance.Secondary),
        new ParamDefinition
          (new Param_ModelAnnotationStyle
           {
             Name = "Style",
             NickName = "As",
             Description = "The annotation style.",
             Optional = true
           }, ParamRelevance.Primary),
        new ParamDefinition
          (new Param_AnnotationTextSettings
           {
             Name = "Text Settings",
             NickName = "Te",
             Description = "Text Settings",
             Optional = true
           }, ParamRelevance.Secondary),
        new ParamDefinition
          (new Param_AnnotationDimensionSettings
           {
             Name = "Dimension Settings",
             NickName = "Di",
             Description = "Dimension Settings",
             Optional = true
           }, ParamRelevance.Secondary),
        new ParamDefinition
          (new Param_AnnotationArrowSettings()
           {
             Name = "Arrow Settings",
             NickName = "Ar",
             Description = "Arrow Settings",
             Optional = true
           }, ParamRelevance.Secondary),
        new ParamDefinition
          (new Param_AnnotationUnitsSettings()
           {
             Name = "Units Settings",
             NickName = "Un",
             Description = "Units Settings",
             Optional = true
           }, ParamRelevance.Secondary),
        new ParamDefinition
          (new Param_AnnotationToleranceSettings()
           {
             Name = "Tolerance Settings",
             NickName = "To",
             Description = "Tolerance Settings",
             Optional = true
           }, ParamRelevance.Secondary)
      };
    
    /// <summary>
    /// Kept one-for-one with the inputs; the output block of SolveInstance walks this array by
    /// index, so entries and write order must stay in step.
    /// </summary>
    private static readonly ParamDefinition[] outputs = new[]
      {
        new ParamDefinition
          (new Param_LinearDimension
           {
             Name = "Aligned Dimension",
             NickName = "D",
             Description = "The Rhino aligned dimension"
           }, ParamRelevance.Binding),
        new ParamDefinition
          (new Param_Plane
           {
             Name = "Plane",
             NickName = "P",
             Description = "Plane that this annotation lies on.",
             Hidden = true
           }, ParamRelevance.Primary),
        new ParamDefinition
          (new Param_Point
           {
             Name = "Point A",
             NickName = "A",
             Description = "First dimension point",
             Hidden = true
           }, ParamRelevance.Binding),
        new ParamDefinition
          (new Param_Point
          {
            Name = "Point B",
            NickName = "B",
            Description = "Second dimension point",
            Hidden = true
          }, ParamRelevance.Binding),
        new ParamDefinition
          (new Param_Number
          {
            Name = "Offset",
            NickName = "O",
            Description = "Offset for the base line."
          }, ParamRelevance.Binding),
        new ParamDefinition
          (new Param_String
           {
             Name = "Text Override",
             NickName = "T",
             Description = "Dimension text. If left empty the length of the dimension will be used."
           }, ParamRelevance.Secondary),
        new ParamDefinition
          (new Param_ModelAnnotationStyle
           {
             Name = "Style",
             NickName = "As",
             Description = "The annotation style."
           }, ParamRelevance.Primary),
        new ParamDefinition
          (new Param_AnnotationTextSettings
           {
             Name = "Text Settings",
             NickName = "Te",
             Description = "Text Settings",
           }, ParamRelevance.Secondary),
        new ParamDefinition
          (new Param_AnnotationDimensionSettings
           {
             Name = "Dimension Settings",
             NickName = "Di",
             Description = "Dimension Settings",
           }, ParamRelevance.Secondary),
        new ParamDefinition
          (new Param_AnnotationArrowSettings()
           {
             Name = "Arrow Settings",
             NickName = "Ar",
             Description = "Arrow Settings",
           }, ParamRelevance.Secondary),
        new ParamDefinition
          (new Param_AnnotationUnitsSettings()
           {
             Name = "Units Settings",
             NickName = "Un",
             Description = "Units Settings",
           }, ParamRelevance.Secondary),
        new ParamDefinition
          (new Param_AnnotationToleranceSettings()
           {
             Name = "Tolerance Settings",
             NickName = "To",
             Description = "Tolerance Settings",
           }, ParamRelevance.Secondary)
      };

    public override GH_Exposure Exposure => GH_Exposure.primary;
    
    /// <summary>
    /// Grasshopper identifies the component type by this value in saved definitions, so it must not
    /// change.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{76c87974-75f6-40b1-a6f6-3ced07a6c903}");
    
    protected override Bitmap Icon => BitmapExtension.LoadSVG("AlignedDimension");
    
    public Component_AlignedDimension() : base(
      name: "Aligned Dimension",
      nickname: "DimAligned",
      description: "Aligned Dimension",
      category: ModuleOptions.ComponentsCategory,
      subCategory: "Annotations")
    { }

    protected override ParamDefinition[] Inputs => inputs;
    
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      {
        // Each read advances index, pairing the next inputs entry with the next out variable.
        int index = 0;
        if (!TryGetData(DA, inputs[index++].Param.Name, out GH_LinearDimension dimension))
          return;
        if (!TryGetData(DA, inputs[index++].Param.Name, out Plane? plane))
          return;
        if (!TryGetData(DA, inputs[index++].Param.Name, out Point3d? ptA))
          return;
        if (!TryGetData(DA, inputs[index++].Param.Name, out Point3d? ptB))
          return;
        if (!TryGetData(DA, inputs[index++].Param.Name, out double? offset))
          return;
        if (!TryGetData(DA, inputs[index++].Param.Name, out string plainTextOverride))
          return;
        if (!TryGetData(DA, inputs[index++].Param.Name, out ModelAnnotationStyle styleOverride))
          return;
        if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationTextSettings textSettings))
          return;
        if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationDimensionSettings dimSettings))
          return;
        if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationArrowSettings arrowSettings))
          return;
        if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationUnitsSettings unitsSettings))
          return;
        if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationToleranceSettings toleranceSettings))
          return;

        // Checks the eleven inputs other than the dimension; with none supplied, the incoming
        // dimension passes straight through to the outputs unchanged.
        if (AnyHasValue(ptA, ptB, offset, plane, plainTextOverride, styleOverride, textSettings, dimSettings, arrowSettings, unitsSettings, toleranceSettings))
        {
          // Fills only the values the user left empty from the existing dimension, so a single new
          // input edits the dimension rather than replacing it.
          if (dimension?.Value is not null)
          {
            dimension.Value.Get3dPoints(out var origPtA, out var origPtB, out var _, out var _, out var origDimLine, out var _);

            if (!ptA.HasValue)
              ptA = origPtA;
            if (!ptB.HasValue)
              ptB = origPtB;
            if (!offset.HasValue)
            {
              // The offset is the signed distance from a plane through A, spanned by A−B and the
              // dimension's normal, to the dimension line point; for A=(0,0,0), B=(10,0,0) in the
              // XY plane with the line through (5,2,0), the normal is +Y and the offset is 2.
              var xFormPlane = new Plane(origPtA, origPtA - origPtB, dimension.Value.Plane.ZAxis);
              offset = xFormPlane.DistanceTo(origDimLine);
            }
          }

          // Works on the result of DuplicateShallow, or on a new LinearDimension when no dimension
          // came in or the duplicate is not a LinearDimension.
          LinearDimension dim = dimension?.Value?.DuplicateShallow() as LinearDimension ?? new LinearDimension();

          // This plane may be replaced further down when points or offset are given, since the
          // geometry is then laid out in a plane built from A→B.
          if (plane.HasValue)
            dim.Plane = plane.Value;

          // Geometry is recomputed only when a point or offset is known, either from input or from
          // the existing dimension.
          if (ptA.HasValue || ptB.HasValue || offset.HasValue)
          {
            // Missing points fall back to the plane origin, or to the world origin without a
            // plane; with no dimension and only B given, A becomes that origin.
            if (!ptA.HasValue)
              ptA = plane.HasValue ? plane.Value.Origin :  Point3d.Origin;
            if (!ptB.HasValue)
              ptB = plane.HasValue ? plane.Value.Origin : Point3d.Origin;
            if (!offset.HasValue)
              offset = 0.0;

            var perpTest = Vector3d.Zero;
            var normDimLine = Vector3d.Zero;
            if (plane.HasValue)
            {
              // Points are projected onto the given plane so the dimension lies in it even when A
              // or B sit off it.
              ptA = plane.Value.ClosestPoint(ptA.Value);
              ptB = plane.Value.ClosestPoint(ptB.Value);
              perpTest = ptB.Value - ptA.Value;

              // A and B closer than the zero tolerance give no direction to measure along, so the
              // solve ends with no outputs set.
              if (perpTest.Length < RhinoMath.ZeroTolerance)
                return;

              // The in-plane normal is Z×(B−A); for the XY plane and A→B=(10,0,0) this is
              // (0,10,0), so a positive offset moves the line toward +Y.
              normDimLine = Vector3d.CrossProduct(plane.Value.ZAxis, perpTest);
            }
            else
            {
              perpTest = ptB.Value - ptA.Value;
              if (perpTest.Length < RhinoMath.ZeroTolerance)
                return;

              // Without a plane, the in-plane normal comes from the existing dimension's plane.
              // With no dimension, or when A→B lies along that plane's normal, it is any vector
              // perpendicular to A→B, so the orientation follows from that helper.
              if (dimension?.Value is not null)
                normDimLine = Vector3d.CrossProduct(dim.Plane.ZAxis, perpTest);
              if (normDimLine.Length < RhinoMath.ZeroTolerance)
                normDimLine = GH_AnnotationBase.PerpVector(perpTest, 1e-9);
            }

            // Origin at A with X along A→B and Y along the in-plane normal, so the dimension runs
            // along this plane's X axis.
            var xformPlane = new Plane(ptA.Value, perpTest, normDimLine);
            // ClosestParameter turns the 3D points into 2D coordinates of this plane, which
            // SetLocations expects.
            xformPlane.ClosestParameter(ptA.Value, out double pointAParamX, out double pointAParamY);
            xformPlane.ClosestParameter(ptB.Value, out double pointBParamX, out double pointBParamY);

            var dimPointA = new Point2d(pointAParamX, pointAParamY);
            // B reuses A's Y so both points lie on one X-parallel line; with X along A→B, B's own
            // Y is already about zero.
            var dimPointB = new Point2d(pointBParamX, pointAParamY);
            // The dimension line point sits at the midpoint of A and B, moved along Y by the
            // offset: A=(0,0), B=(10,0), offset 2 give (5,2).
            var dimPoint = 0.5 * (dimPointA + dimPointB) + new Vector2d(0.0, offset.Value);

            dim.Plane = xformPlane;
            dim.SetLocations(dimPointA, dimPointB, dimPoint);
          }

          // Starts from the incoming overrides so settings not supplied now are kept.
          ModelAnnotationStyle newStyleOverride = dimension?.Overrides;
          if (AnyHasValue(textSettings, dimSettings, arrowSettings, unitsSettings, toleranceSettings))
          {
            // Settings are merged through the Attributes form: existing overrides or a fresh set,
            // with each supplied group replacing its counterpart.
            ModelAnnotationStyle.Attributes annotationStyle = newStyleOverride?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();
            if (!ReferenceEquals(textSettings, null))
              annotationStyle.TextSettings = textSettings;
            if (!ReferenceEquals(dimSettings, null))
              annotationStyle.DimensionSettings = dimSettings;
            if (!ReferenceEquals(arrowSettings, null))
              annotationStyle.ArrowSettings = arrowSettings;
            if (!ReferenceEquals(unitsSettings, null))
              annotationStyle.UnitsSettings = unitsSettings;
            if (!ReferenceEquals(toleranceSettings, null))
              annotationStyle.ToleranceSettings = toleranceSettings;

            newStyleOverride = (ModelAnnotationStyle) annotationStyle;
          }

          // The wrapper is rebuilt around the new geometry, taking the input style first and the
          // incoming dimension's style otherwise.
          dimension = new GH_LinearDimension(dim, styleOverride ?? dimension?.Style);
          // Overrides are assigned after construction so the merged or carried-over settings land
          // on the new wrapper.
          if (newStyleOverride is not null)
            dimension.Overrides = newStyleOverride;
          // A null text input leaves the text alone; any other string, even an empty one, is
          // applied.
          if (plainTextOverride is not null)
            dimension.PlainText = plainTextOverride;
          // Wrapping is run again so wrapped text fits the rebuilt geometry.
          if (dimension?.Value?.TextIsWrapped == true)
            dimension.Value.WrapText();
        }

        // Outputs are written only when a dimension exists, either passed through or rebuilt.
        if (dimension?.Value is not null)
        {
          index = 0;
          TrySetData(DA, outputs[index++].Param.Name, ()=>dimension);
          TrySetData(DA, outputs[index++].Param.Name, () => dimension.Value.Plane);

          // The first two points returned by Get3dPoints become outputs A and B, and the fifth
          // (the dimension line point) feeds the offset.
          if (dimension.Value.Get3dPoints(out Point3d ext1End, out Point3d ext2End, out var _, out var _, out var dimLine, out var _))
          {
            // Same measurement as for an incoming dimension, so the output offset matches what the
            // input side derives from it.
            var xformPlane = new Plane(ext1End, ext1End - ext2End, dimension.Value.Plane.ZAxis);
            double dimLineOffset = xformPlane.DistanceTo(dimLine);

            TrySetData(DA, outputs[index++].Param.Name, () => ext1End);
            TrySetData(DA, outputs[index++].Param.Name, () => ext2End);
            TrySetData(DA, outputs[index++].Param.Name, () => dimLineOffset);
          }
          else
          {
            // Skips outputs A, B and offset together so the following writes still land on Text
            // Override and later entries.
            index += 3;
          }

          TrySetData(DA, outputs[index++].Param.Name, () => dimension.PlainText);
          TrySetData(DA, outputs[index++].Param.Name, () => dimension.Style);

          // Each settings output is null when the dimension carries no overrides.
          TrySetData(DA, outputs[index++].Param.Name, () => dimension.Overrides?.TextSettings);
          TrySetData(DA, outputs[index++].Param.Name, () => dimension.Overrides?.DimensionSettings);
          TrySetData(DA, outputs[index++].Param.Name, () => dimension.Overrides?.ArrowSettings);
          TrySetData(DA, outputs[index++].Param.Name, () => dimension.Overrides?.UnitsSettings);
          TrySetData(DA, outputs[index++].Param.Name, () => dimension.Overrides?.ToleranceSettings);
        }
      }
    }
  }
}
