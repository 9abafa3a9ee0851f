/*
 * Builds a Rhino hatch from a planar boundary surface, or duplicates one supplied through the
 * Hatch input. It then applies whichever pattern, placement, display and gradient inputs are set,
 * and outputs the hatch together with its properties broken out. SolveInstance reads every input
 * by name in the order of the static inputs array. It writes every output in the order of the
 * outputs array, so each array and its matching read or write sequence must be kept in step. A
 * PassThrough object holds the working hatch and its plane, and its getters supply each output
 * value from the finished hatch.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Display;

namespace IOComponents.Rhinoceros.Drafting
{
  /// <summary>
  /// Grasshopper component whose inputs both create and modify a hatch; its outputs mirror the
  /// inputs so a hatch can be taken apart and fed back in.
  /// </summary>
  public class Component_Hatch : ZuiComponent
  {
    #region inputs and outputs
    /// <summary>
    /// Position matters: SolveInstance walks this array with a running index and fetches each value
    /// by the parameter's Name, so reordering entries here without reordering the reads there
    /// mismatches types and values.
    /// </summary>
    private static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_Hatch()
      {
        Name = "Hatch",
        NickName = "H",
        Description = "The Rhino hatch",
        Optional = true,
      }, ZuiComponent.ParamRelevance.Binding),

      new ParamDefinition(new Param_Surface()
      {
        Name = "Boundary",
        NickName = "B",
        Description = "The planar surface or curve which defines the boundaries of the hatch",
        Optional = true,
        Hidden = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Plane()
      {
        Name = "Plane",
        NickName = "P",
        Description = "The hatch pattern base plane",
        Optional = true,
        Hidden = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelHatchPattern()
      {
        Name = "Hatch Pattern",
        NickName = "Hp",
        Description = "Hatch pattern style",
        Optional = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Point()
      {
        Name = "Base Point",
        NickName = "Bp",
        Description = "The hatch pattern base point",
        Optional = true,
        Hidden = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Number()
      {
        Name = "Rotation",
        NickName = "R",
        Description = "Pattern rotation",
        Optional = true,
        AngleParameter = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Number()
      {
        Name = "Scale",
        NickName = "S",
        Description = "Pattern scale",
        Optional = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean()
      {
        Name = "Show Boundary",
        NickName = "Sb",
        Description = "Show boundary",
        Optional = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_ItemDisplayColor()
      {
        Name = "Boundary Colour",
        NickName = "Bc",
        Description = "Boundary colour",
        Optional = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_ItemDisplayColor()
      {
        Name = "Boundary Print Colour",
        NickName = "Bpc",
        Description = "Boundary print colour",
        Optional = true,
      }, ZuiComponent.ParamRelevance.Secondary),

      new ParamDefinition(new Param_ModelLineWidth()
      {
        Name = "Boundary Print Width",
        NickName = "Bpw",
        Description = "Boundary print width",
        Optional = true,
      }, ZuiComponent.ParamRelevance.Secondary),

      new ParamDefinition(new Param_Colour()
      {
        Name = "Background Colour",
        NickName = "Bc",
        Description = "Background colour",
        Optional = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Colour()
      {
        Name = "Background Print Colour",
        NickName = "Bpc",
        Description = "Background print colour",
        Optional = true,
      }, ZuiComponent.ParamRelevance.Secondary),

      new ParamDefinition(new Param_DisplayColorGradient()
      {
        Name = "Fill Style",
        NickName = "Fs",
        Description = "Fill style",
        Optional = true,
      }, ZuiComponent.ParamRelevance.Primary),
    };

    /// <summary>
    /// Mirrors the inputs in the same order, except that Boundary comes out as a list of curves
    /// (outer loops first, then inner loops) rather than a surface.
    /// </summary>
    private static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_Hatch()
      {
        Name = "Hatch",
        NickName = "H",
        Description = "The Rhino hatch",
      }, ZuiComponent.ParamRelevance.Binding),

      new ParamDefinition(new Param_Curve()
      {
        Name = "Boundary",
        NickName = "B",
        Description = "The planar curves which define the boundaries of the hatch",
        Access = GH_ParamAccess.list,
        Hidden = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Plane()
      {
        Name = "Plane",
        NickName = "P",
        Description = "The hatch pattern base plane",
        Hidden = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelHatchPattern()
      {
        Name = "Hatch Pattern",
        NickName = "Hp",
        Description = "Hatch pattern style",
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Point()
      {
        Name = "Base Point",
        NickName = "Bp",
        Description = "The hatch pattern base point",
        Hidden = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Number()
      {
        Name = "Rotation",
        NickName = "R",
        Description = "Pattern rotation",
        AngleParameter = true,
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Number()
      {
        Name = "Scale",
        NickName = "S",
        Description = "Pattern scale",
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean()
      {
        Name = "Show Boundary",
        NickName = "Sb",
        Description = "Show boundary",
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_ItemDisplayColor()
      {
        Name = "Boundary Colour",
        NickName = "Bc",
        Description = "Boundary colour",
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_ItemDisplayColor()
      {
        Name = "Boundary Print Colour",
        NickName = "Bpc",
        Description = "Boundary print colour",
      }, ZuiComponent.ParamRelevance.Secondary),

      new ParamDefinition(new Param_ModelLineWidth()
      {
        Name = "Boundary Print Width",
        NickName = "Bpw",
        Description = "Boundary print width",
      }, ZuiComponent.ParamRelevance.Secondary),

      new ParamDefinition(new Param_Colour()
      {
        Name = "Background Colour",
        NickName = "Bc",
        Description = "Background colour",
      }, ZuiComponent.ParamRelevance.Primary),

      new ParamDefinition(new Param_Colour()
      {
        Name = "Background Print Colour",
        NickName = "Bpc",
        Description = "Background print colour",
      }, ZuiComponent.ParamRelevance.Secondary),

      new ParamDefinition(new Param_DisplayColorGradient()
      {
        Name = "Fill Style",
        NickName = "Fs",
        Description = "Fill style",
        Hidden = true,
      }, ZuiComponent.ParamRelevance.Primary),
    };
    #endregion
    #region fields and properties

    public override GH_Exposure Exposure
      => GH_Exposure.secondary;

    /// <summary>
    /// The icon bitmap is loaded from the "Hatch" SVG each time this getter runs.
    /// </summary>
    protected override System.Drawing.Bitmap Icon
    {
      get
      {
        return BitmapExtension.LoadSVG("Hatch");
      }
    }

    /// <summary>
    /// Grasshopper identifies the component type in saved definitions by this Guid, so it must stay
    /// fixed.
    /// </summary>
    public override Guid ComponentGuid
      => new Guid("{3BBD57F0-D6D7-4863-AB2B-D094015B286C}");

    #endregion

    public Component_Hatch() : base(
      "Model Hatch", "Hatch", "Model Hatch",
      ModuleOptions.ComponentsCategory,
      ModuleOptions.DraftingSubcategory)
    { }

    /// <summary>
    /// Both properties hand the shared static definitions to the base class; every instance uses
    /// the same ParamDefinition objects.
    /// </summary>
    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// After the base maintenance runs, the preset list of the Boundary Print Width input is
    /// replaced with a fixed set of eighteen widths.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      int indexPrintWidth = this.Params.IndexOfInputParam("Boundary Print Width");

      // The lookup is by name, and a negative index means the input is not currently present, so
      // nothing is set.
      if (indexPrintWidth >= 0)
      {
        (this.Params.Input[indexPrintWidth] as Param_ModelLineWidth).Values = new ModelLineWidth[]
        {
                new ModelLineWidth(-10.0),new ModelLineWidth(0.0),
                new ModelLineWidth(0.0001),new ModelLineWidth(0.13), new ModelLineWidth(0.18),
                new ModelLineWidth(0.25),new ModelLineWidth(0.3), new ModelLineWidth(0.35),
                new ModelLineWidth(0.5),new ModelLineWidth(0.6),new ModelLineWidth(0.7),
                new ModelLineWidth(0.8),new ModelLineWidth(0.9),new ModelLineWidth(1),
                new ModelLineWidth(1.2),new ModelLineWidth(1.4),new ModelLineWidth(2.0), 
                new ModelLineWidth(-1.0)
        };
      }
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Prepare objects for pass-through
      var info = new PassThrough
      {
        component = this,
      };

      #region getting input
      // obtain input and type checking
      int iInput = 0;

      // Only the Hatch read can stop the solve. A failed read of any other input is ignored, and
      // that value stays null and counts as "not supplied" below.
      if (!TryGetData<GH_Hatch>(DA, inputs[iInput++].Param.Name, out info.hatch)) return;
      // Each read advances iInput exactly once so the next name lines up with the next entry in
      // inputs; the final read uses iInput without advancing because it is the last entry.
      TryGetData<Brep>(DA, inputs[iInput++].Param.Name, out Brep boundarySrf);
      TryGetData<Plane>(DA, inputs[iInput++].Param.Name, out info.plane);
      TryGetData<ModelHatchPattern>(DA, inputs[iInput++].Param.Name, out ModelHatchPattern pattern);
      TryGetData<Point3d>(DA, inputs[iInput++].Param.Name, out Point3d? point);
      TryGetData<double>(DA, inputs[iInput++].Param.Name, out double? angle);
      TryGetData<double>(DA, inputs[iInput++].Param.Name, out double? scale);
      TryGetData<bool>(DA, inputs[iInput++].Param.Name, out bool? showBoundary);
      TryGetData<ItemDisplayColor>(DA, inputs[iInput++].Param.Name, out ItemDisplayColor boundaryColor);
      TryGetData<ItemDisplayColor>(DA, inputs[iInput++].Param.Name, out ItemDisplayColor boundaryPlotColor);
      TryGetData<ModelLineWidth>(DA, inputs[iInput++].Param.Name, out ModelLineWidth boundaryPlotWidth);
      TryGetData<Color>(DA, inputs[iInput++].Param.Name, out Color? bgColor);
      TryGetData<Color>(DA, inputs[iInput++].Param.Name, out Color? bgPlotColor);
      TryGetData<ColorGradient>(DA, inputs[iInput].Param.Name, out ColorGradient gradient);
      #endregion

      // Plane is not part of this test, so a Plane alone changes nothing. When none of these
      // inputs has a value, the input hatch (or null) goes straight to the outputs without being
      // duplicated.
      if (AnyHasValue(
        boundarySrf, pattern, point, angle, scale,
        showBoundary, boundaryColor, boundaryPlotColor, boundaryPlotWidth,
        bgColor, bgPlotColor, gradient))
      {
        #region ensure valid scale value
        // A null scale makes this lifted comparison false, so only a supplied value is checked: 0
        // or 1e-7 is rejected, while 1e-6 passes.
        if (scale < 1E-6)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error,
            $"Scale value may not be less than 1e-6");
          return;
        }
        #endregion

        // The hatch stores rotation in radians. When the Rotation input is set to degrees, the
        // value is converted first, so 90 becomes about 1.5708; rotation_getter applies the
        // reverse conversion on output.
        if (angle != null && (this.Params.Input[this.Params.IndexOfInputParam("Rotation")] as Param_Number).UseDegrees)
          angle = RhinoMath.ToRadians(angle.Value);

        // With a boundary, a new hatch is built; without one, the input hatch is duplicated
        // further down.
        if (boundarySrf != null) // creating a new hatch
        {
          #region process boundary surface
          // Planarity is tested on the first face only, using the document tolerance; the plane
          // found there supplies the origin and normal used below.
          if (!boundarySrf.Faces[0].TryGetPlane(out Plane cPlane, Grasshopper.Utility.DocumentTolerance()))
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Input boundary should be planar");
            return;
          }
          #endregion

          // The outer loop becomes the outer boundary curve. The inner-loop query is deferred: it
          // is rebuilt on every enumeration and actually runs when Hatch.Create enumerates it.
          Curve cOuterB = boundarySrf.Loops.First((x) => x.LoopType == BrepLoopType.Outer).To3dCurve();
          System.Collections.Generic.IEnumerable<Curve> cInnerBs = boundarySrf.Loops.Where((x) => x.LoopType != BrepLoopType.Outer).Select((x) => x.To3dCurve());
          Hatch cHatch;

          // With no Plane input, a hatch plane is derived from the face normal n. When n has a
          // horizontal part, x = (-n.Y, n.X, 0) is a horizontal direction perpendicular to n. When
          // n is vertical, x = (n.Z, 0, -n.X). For example, n = (0,0,1) gives x = (1,0,0) and y =
          // n × x = (0,1,0), which is world XY. n = (1,0,0) gives x = (0,1,0) and y = (0,0,1).
          if (info.plane == null)
          {
            Vector3d xAxis = (!Vector3d.Zero.EpsilonEquals(new Vector3d(cPlane.ZAxis.X, cPlane.ZAxis.Y, 0), RhinoMath.SqrtEpsilon)) ?
              new Vector3d(-cPlane.ZAxis.Y, cPlane.ZAxis.X, 0) :
              new Vector3d(cPlane.ZAxis.Z, 0, -cPlane.ZAxis.X);

            cPlane = new Plane(
              cPlane.Origin,
              xAxis,
              Vector3d.CrossProduct(cPlane.ZAxis, xAxis));

            // The bounding box is taken in the new plane's coordinates. Its centre becomes the
            // plane origin: X from 2 to 6 and Y from -1 to 3 puts the origin at PointAt(4, 1).
            BoundingBox cBox = boundarySrf.GetBoundingBox(cPlane);

            cPlane.Origin = cPlane.PointAt(
              (cBox.Max.X + cBox.Min.X) * 0.5,
              (cBox.Max.Y + cBox.Min.Y) * 0.5);

            // Storing the derived plane here lets the transform and Hatch.Create below use one
            // plane for both branches.
            info.plane = cPlane;
          }
          else
          {
            // With a Plane input, the boundary curves are projected onto it; projection can yield
            // null, which the next check catches.
            cOuterB = Curve.ProjectToPlane(cOuterB, info.plane.Value);
            cInnerBs = cInnerBs.Select((x) => Curve.ProjectToPlane(x, info.plane.Value));
          }

          // validate
          if (cOuterB == null || cInnerBs.Any((x) => x == null))
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Failed to project Boundary on the hatch plane");
            return;
          }
          else
          {
            // The same change-of-basis transform is applied to the outer curve and, lazily, to
            // each inner curve.
            Transform xform = Transform.ChangeBasis(Plane.WorldXY, info.plane.Value);
            cOuterB.Transform(xform);
            // An inner curve whose transform fails becomes null and is later dropped by
            // OfType<Curve>(), so the hatch is built without that hole instead of raising an
            // error.
            cInnerBs = cInnerBs.Select((x) => x.Transform(xform) ? x : null);
          }

          // create the hatch
          cHatch = Hatch.Create(
            info.plane.Value, cOuterB, cInnerBs.OfType<Curve>(),
            0, 0, 1);

          #region creates or modifies Hatch
          if (cHatch != null)
          {
            // Pattern placement values come from the input hatch when one is given; otherwise
            // origin, rotation 0, scale 1 and pattern index -1 are used. Explicit Rotation, Scale
            // and Base Point inputs override these later.
            cHatch.BasePoint = info.hatch?.Value?.BasePoint ?? Point3d.Origin;
            cHatch.PatternRotation = info.hatch?.Value?.PatternRotation ?? 0;
            cHatch.PatternScale = info.hatch?.Value?.PatternScale ?? 1;
            cHatch.PatternIndex = info.hatch?.Value?.PatternIndex ?? -1;

            cHatch.SetGradientFill(info.hatch?.Value?.GetGradientFill());

            // create the hatch after all properties being configurated,
            info.hatch = new GH_Hatch(cHatch, info.hatch?.Pattern)
            {
              BoundaryVisible = info.hatch?.BoundaryVisible ?? false,
              BackgroundColor = info.hatch?.BackgroundColor ?? Color.Empty,
              BackgroundPlotColor = bgPlotColor ?? Color.Empty,
              BoundaryColor = boundaryColor?.Color ?? Color.Empty,
              BoundaryColorSource = boundaryColor?.Source ?? ItemColorSource.ColorFromLayer,
              BoundaryPlotColor = boundaryPlotColor?.Color ?? Color.Empty,
              BoundaryPlotColorSource = boundaryPlotColor?.Source ?? ItemColorSource.ColorFromLayer,
              BoundaryPlotWeightMillimeters = boundaryPlotWidth?.Value ?? 0,
            };
          }
          else
          {
            // Hatch.Create returned null, so the boundary curves could not form a hatch.
            AddRuntimeMessage(
              GH_RuntimeMessageLevel.Error, 
              $"Input parameter Boundary is not valid for Hatch creation.");
            return;
          }
          #endregion
        }
        else
        {
          // user may only wants to clone a hatch from input without alteration
          if (info.hatch != null)
          {
            // The duplicate keeps the input object untouched. Its ReferenceID is cleared, so the
            // copy carries no reference id from the input.
            info.hatch = info.hatch.DuplicateHatch();
            info.hatch.ReferenceID = Guid.Empty;
          }
          else
          {
            // null input and value assigning
            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark,
              $"Assign 'Boundary' input to create a new hatch,\r\nor use the 'Hatch' input to modify an existing one.");
            return;
          }
        }

        #region modifies existing hatch
        // Each override below is applied only when its input was supplied, so an unset input keeps
        // the value already on the hatch.
        if (info.hatch != null)
        {
          if (pattern != null) info.hatch.Pattern = pattern;

          if (showBoundary != null) info.hatch.BoundaryVisible = showBoundary.Value;

          if (bgColor != null) info.hatch.BackgroundColor = bgColor.Value;

          if (bgPlotColor != null) info.hatch.BackgroundPlotColor = bgPlotColor.Value;

          if (boundaryColor != null)
          {
            // A display colour that carries no explicit colour is stored as Color.Empty, and its
            // source is kept.
            info.hatch.BoundaryColor = boundaryColor.Color ?? Color.Empty;
            info.hatch.BoundaryColorSource = boundaryColor.Source;
          }

          if (boundaryPlotColor != null)
          {
            info.hatch.BoundaryPlotColor = boundaryPlotColor.Color ?? Color.Empty;
            info.hatch.BoundaryPlotColorSource = boundaryPlotColor.Source;
          }

          if (boundaryPlotWidth != null)
          {
            info.hatch.BoundaryPlotWeightMillimeters = boundaryPlotWidth.Value;
          }

          // Scale, rotation, base point and gradient live on the Rhino geometry, so they are
          // skipped when the wrapper holds no geometry.
          if (info.hatch.Value != null)
          {
            if (scale != null) info.hatch.Value.PatternScale = (double)scale;
            if (angle != null) info.hatch.Value.PatternRotation = (double)angle;
            if (point != null) info.hatch.Value.BasePoint = (Point3d)point;

            if (gradient != null)
            {
              // When both gradient points are valid, the input gradient object itself is applied.
              // Otherwise it is duplicated first, so filling in points never alters the input.
              ColorGradient gFill = gradient;

              if (!gFill.StartPoint.IsValid || !gFill.EndPoint.IsValid)
              {
                gFill = gradient.Duplicate();

                // Missing points are derived from the hatch's bounding box in its own plane. With
                // X from 0 to 10 and Y from 0 to 4, rotateH = (0,2) is the left-edge middle,
                // rotateV = (5,2) is the centre and slide = (10,2) is the right-edge middle.
                var bBox = info.hatch.Value.GetBoundingBox(info.hatch.Value.Plane);

                Point2d // these points are local
                  rotateH = new Point2d((bBox.Min.X), (bBox.Center.Y)),
                  rotateV = new Point2d(bBox.Center.X, bBox.Center.Y),
                  slide = new Point2d((bBox.Max.X), (bBox.Center.Y));

                // This branch is only reached with at least one invalid point, so equal validity
                // here means both are missing.
                if (gFill.StartPoint.IsValid == gFill.EndPoint.IsValid)
                {
                  // In that example, a linear gradient runs from (0,2) to (10,2) across the full
                  // width.
                  if (gFill.GradientType == GradientType.Linear || gFill.GradientType == GradientType.LinearDisabled)
                  {
                    if (!gFill.StartPoint.IsValid) gFill.StartPoint = info.hatch.Value.Plane.PointAt(rotateH.X, rotateH.Y);
                    if (!gFill.EndPoint.IsValid) gFill.EndPoint = info.hatch.Value.Plane.PointAt(slide.X, slide.Y);
                  }
                  else if (gFill.GradientType == GradientType.Radial || gFill.GradientType == GradientType.RadialDisabled)
                  {
                    if (!gFill.StartPoint.IsValid) gFill.StartPoint = info.hatch.Value.Plane.PointAt(rotateV.X, rotateV.Y);
                    if (!gFill.EndPoint.IsValid) gFill.EndPoint = info.hatch.Value.Plane.PointAt(slide.X, slide.Y);
                  }
                }
                else
                {
                  // When only one point is missing, it is placed at the box centre (5,2 in the
                  // example).
                  if (!gFill.StartPoint.IsValid)
                    gFill.StartPoint = info.hatch.Value.Plane.PointAt(rotateV.X, rotateV.Y);

                  if (!gFill.EndPoint.IsValid)
                    gFill.EndPoint = info.hatch.Value.Plane.PointAt(rotateV.X, rotateV.Y);
                }
              }

              info.hatch.Value.SetGradientFill(gFill);
            }
          }
        }
        #endregion
      }

      #region set output
      // Outputs are written only when a hatch exists. Each output receives the matching
      // PassThrough getter in outputs order, so every value is read from the final hatch.
      if (info.hatch != null)
      {
        int iOutput = 0;

        TrySetData<GH_Hatch>(DA, outputs[iOutput++].Param.Name, info.hatch_getter);
        TrySetDataList<Curve>(DA, outputs[iOutput++].Param.Name, info.boundary_getter);
        TrySetData<Plane?>(DA, outputs[iOutput++].Param.Name, info.plane_getter);
        TrySetData<ModelHatchPattern>(DA, outputs[iOutput++].Param.Name, info.pattern_getter);
        TrySetData<Point3d?>(DA, outputs[iOutput++].Param.Name, info.point_getter);
        TrySetData<double>(DA, outputs[iOutput++].Param.Name, info.rotation_getter);
        TrySetData<double?>(DA, outputs[iOutput++].Param.Name, info.scale_getter);
        TrySetData<bool>(DA, outputs[iOutput++].Param.Name, info.boundaryVisible_getter);
        TrySetData<ItemDisplayColor>(DA, outputs[iOutput++].Param.Name, info.boundaryColorv_getter);
        TrySetData<ItemDisplayColor>(DA, outputs[iOutput++].Param.Name, info.boundaryPlotColor_getter);
        TrySetData<double>(DA, outputs[iOutput++].Param.Name, info.boundaryPlotWidth_getter);
        TrySetData<Color>(DA, outputs[iOutput++].Param.Name, info.bgColor_getter);
        TrySetData<Color>(DA, outputs[iOutput++].Param.Name, info.bgPlotColor_getter);
        TrySetData<ColorGradient>(DA, outputs[iOutput++].Param.Name, info.gradient_getter);
      }
      #endregion
    }

    /// <summary>
    /// Holds the working hatch for one solve. Its getter methods are passed to the output-setting
    /// calls so that each output value is derived from that hatch.
    /// </summary>
    private sealed class PassThrough
    {
      public Component_Hatch component; // this GH component
      public GH_Hatch hatch; // original hatch object from input
      /// <summary>
      /// Set from the Plane input or from the plane derived from the boundary; the Plane output
      /// instead reads the plane stored on the hatch geometry.
      /// </summary>
      public Plane? plane;

      #region getters
      // a few getters used for pass-through and also when assigning data for corresponding output
      public GH_Hatch hatch_getter()
        => hatch;

      /// <summary>
      /// Outer loops (true) come first, followed by inner loops (false); the result is null when
      /// the wrapper holds no geometry.
      /// </summary>
      public IEnumerable<Curve> boundary_getter()
        => hatch.Value?.Get3dCurves(true).Concat(hatch.Value.Get3dCurves(false));

      public Plane? plane_getter()
        => hatch.Value?.Plane;

      public ModelHatchPattern pattern_getter()
        => hatch.Pattern;

      public Point3d? point_getter()
        => hatch.Value?.BasePoint;

      /// <summary>
      /// Converts the stored radians back to degrees when the Rotation output is set to degrees, so
      /// π/2 is output as 90. The result is NaN when there is no geometry.
      /// </summary>
      public double rotation_getter()
        => (component.Params.Output[component.Params.IndexOfOutputParam("Rotation")] as Param_Number).UseDegrees
          ? RhinoMath.ToDegrees(hatch.Value?.PatternRotation ?? double.NaN)
          : (hatch.Value?.PatternRotation ?? double.NaN);

      public double? scale_getter()
        => hatch.Value?.PatternScale;

      public bool boundaryVisible_getter()
        => hatch.BoundaryVisible;

      /// <summary>
      /// Rebuilds a display colour from the stored source and colour, so the output matches the
      /// shape of the Boundary Colour input.
      /// </summary>
      public ItemDisplayColor boundaryColorv_getter()
        => new ItemDisplayColor(new ItemDisplayColor.Value(
          hatch.BoundaryColorSource, (Grasshopper.Rhinoceros.ModelColor)hatch.BoundaryColor));

      public ItemDisplayColor boundaryPlotColor_getter()
        => new ItemDisplayColor(new ItemDisplayColor.Value(
          hatch.BoundaryPlotColorSource, (Grasshopper.Rhinoceros.ModelColor)hatch.BoundaryPlotColor));

      public double boundaryPlotWidth_getter()
        => hatch.BoundaryPlotWeightMillimeters;

      public Color bgColor_getter()
        => hatch.BackgroundColor;

      public Color bgPlotColor_getter()
        => hatch.BackgroundPlotColor;

      /// <summary>
      /// Returns the gradient fill from the geometry, or null when the wrapper holds no geometry.
      /// </summary>
      public ColorGradient gradient_getter()
        => hatch.Value?.GetGradientFill();
      #endregion
    }
  }
}
