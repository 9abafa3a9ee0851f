/*
 * Builds or edits a Rhino angular dimension in a Grasshopper component from two lines, an optional
 * plane, an optional point on the arc, text, style and annotation settings. SolveInstance reads
 * the inputs by walking the static inputs table with a running index, so the read order must match
 * the table order. When any input besides the dimension has a value, it works on a duplicate of
 * the incoming dimension or on a placeholder. It fills in missing lines, derives the dimension
 * plane from where the lines meet, and places the arc through the given point or at the middle of
 * a computed arc. Settings are then merged into overrides, and every output is written from the
 * result.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;

namespace IOComponents.Rhinoceros.Annotations
{
    /// <summary>
    /// Grasshopper component that hands its parameter tables to the Component_Annotation base
    /// through the Inputs and Outputs overrides.
    /// </summary>
    public sealed class Component_AngularDimensionFromLines : Component_Annotation
    {
        /// <summary>
        /// Every input is optional, so a component with only a dimension connected passes that
        /// dimension through unchanged. SolveInstance reads these by position, so adding or
        /// reordering entries must be mirrored there.
        /// </summary>
        static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_AngularDimension{Name = "Angle Dimension", NickName = "D", Description = "The Rhino anglular dimension", Optional = true}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Plane{Name = "Plane", NickName = "P", Description = "Plane that this annotation lies on.", Optional = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Line{Name = "Line A", NickName = "A", Description = "The line which defines the direction of the first leg of the angle.", Optional = true}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Line{Name = "Line B", NickName = "B", Description = "The line which defines the direction of the second leg of the angle.", Optional = true}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Point{Name = "Dimension Location", NickName = "Dl", Description = "A point on the dimension arc.", Optional = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String{Name = "Text Override", NickName = "T", Description = "Dimension text. If left empty the length of the dimension will be used.", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelAnnotationStyle{Name = "Style", NickName = "As", Description = "The annotation style.", Optional = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationTextSettings{Name = "Text Settings", NickName = "Te", Description = "Text Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationDimensionSettings{Name = "Dimension Settings", NickName = "Di", Description = "Dimension Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrowSettings{Name = "Arrow Settings", NickName = "Ar", Description = "Arrow Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationUnitsSettings{Name = "Units Settings", NickName = "Un", Description = "Units Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationToleranceSettings{Name = "Tolerance Settings", NickName = "To", Description = "Tolerance Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
        };

        /// <summary>
        /// Mirrors the inputs one to one, with the geometric outputs hidden. SolveInstance writes
        /// them in this same order.
        /// </summary>
        static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_AngularDimension{Name = "Angle Dimension", NickName = "D", Description = "The Rhino anglular dimension"}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Plane{Name = "Plane", NickName = "P", Description = "Plane that this annotation lies on.", Hidden = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Line{Name = "Line A", NickName = "A", Description = "The line which defines the direction of the first leg of the angle.", Hidden = true}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Line{Name = "Line B", NickName = "B", Description = "The line which defines the direction of the second leg of the angle.", Hidden = true}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Point{Name = "Dimension Location", NickName = "Dl", Description = "A point on the dimension arc.", Hidden = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String{Name = "Text Override", NickName = "T", Description = "Dimension text. If left empty the length of the dimension will be used."}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_ModelAnnotationStyle{Name = "Style", NickName = "As", Description = "The annotation style."}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationTextSettings{Name = "Text Settings", NickName = "Te", Description = "Text Settings"}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationDimensionSettings{Name = "Dimension Settings", NickName = "Di", Description = "Dimension Settings"}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrowSettings{Name = "Arrow Settings", NickName = "Ar", Description = "Arrow Settings"}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationUnitsSettings{Name = "Units Settings", NickName = "Un", Description = "Units Settings"}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationToleranceSettings{Name = "Tolerance Settings", NickName = "To", Description = "Tolerance Settings"}, ZuiComponent.ParamRelevance.Secondary),
        };

        public override GH_Exposure Exposure => GH_Exposure.primary;
        /// <summary>
        /// Fixed identity of this component type; it must stay unique and unchanged.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{08a8ba79-88b0-47c7-8e8b-be30d6ce6b50}");
        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("AngleDimension");

        /// <summary>
        /// Registers the display name, nickname, description, category and the "Annotations"
        /// subcategory.
        /// </summary>
        public Component_AngularDimensionFromLines()
          : base("Angle Dimension (Lines)", "DimAngle-L", "Angle Dimension From Lines",
                ModuleOptions.ComponentsCategory, "Annotations")
        { }

        protected override ZuiComponent.ParamDefinition[] Inputs => inputs;
        protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Running position into the inputs table. Any failed read ends the solve before any
            // output is set.
            int _inputIndex = 0;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out GH_AngularDimension dimension)) return;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out Plane? plane)) return;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out Line? lineA)) return;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out Line? lineB)) return;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out Point3d? cornerPoint)) return;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out string plainText)) return;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out ModelAnnotationStyle style)) return;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out AnnotationTextSettings textSettings)) return;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out AnnotationDimensionSettings dimensionSettings)) return;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out AnnotationArrowSettings arrowSettings)) return;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out AnnotationUnitsSettings unitsSettings)) return;
            if (!this.TryGetData(DA, inputs[_inputIndex++].Param.Name, out AnnotationToleranceSettings toleranceSettings)) return;

            // The dimension is rebuilt only when at least one other input has a value. Otherwise
            // the incoming dimension, possibly null, flows to the outputs as it is.
            if (AnyHasValue(plane, lineA, lineB, cornerPoint, plainText, style, textSettings, dimensionSettings, arrowSettings, unitsSettings, toleranceSettings))
            {
                // The starting plane is the existing dimension's plane, or World XY when there is
                // none.
                var pln = dimension?.Value is null ? Plane.WorldXY : dimension.Value.Plane;

                if (plane.HasValue)
                {
                    // The origin is moved to the point on the given plane nearest the world
                    // origin. Two inputs describing the same plane with different origins
                    // therefore give the same starting plane.
                    var origin = plane.Value.ClosestPoint(Point3d.Origin);
                    pln = new Plane(origin, plane.Value.XAxis, plane.Value.YAxis);
                }

                // Edits go to the object returned by DuplicateShallow, not to the input's Value.
                // When there is no usable dimension, a placeholder with radius double.Epsilon and
                // zero angle is built. AdjustFromPoints or the plane assignment later reshapes it.
                var dim = dimension?.Value?.DuplicateShallow() as AngularDimension;
                if (dim is null)
                {
                    dim = new AngularDimension(new Arc(new Circle(pln, double.Epsilon), 0.0), 0.0);
                    dim.DimlinePoint = Point2d.Origin;
                }

                var angularDimension = dim;

                // A missing line A is rebuilt from the old dimension, running from DefPoint1 to
                // ArrowPoint1 after mapping those 2D plane coordinates to 3D. Without a dimension,
                // it copies line B, which may itself be missing.
                if (!lineA.HasValue)
                {
                    if (dimension is not null)
                    {
                        var ptOldA = (angularDimension.Plane).PointAt(angularDimension.DefPoint1.X, angularDimension.DefPoint1.Y);
                        var ptOldB = (angularDimension.Plane).PointAt(angularDimension.ArrowPoint1.X, angularDimension.ArrowPoint1.Y);
                        lineA = new Line(ptOldA, ptOldB);
                    }
                    else lineA = lineB;
                }

                // Line B is filled the same way from DefPoint2 and ArrowPoint2, or copied from
                // line A. When both lines are absent and there is no dimension, both stay empty
                // and the warning below ends the solve.
                if (!lineB.HasValue)
                {
                    if (dimension is not null)
                    {
                        var ptOldA = (angularDimension.Plane).PointAt(angularDimension.DefPoint2.X, angularDimension.DefPoint2.Y);
                        var ptOldB = (angularDimension.Plane).PointAt(angularDimension.ArrowPoint2.X, angularDimension.ArrowPoint2.Y);
                        lineB = new Line(ptOldA, ptOldB);
                    }
                    else lineB = lineA;
                }

                if (!lineA.HasValue || !lineB.HasValue)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input lines are needed to define the angle.");
                    return;
                }

                // Both lines are projected onto the given plane, so legs drawn off that plane are
                // flattened into it first.
                if (plane.HasValue)
                {
                    lineA = new Line(plane.Value.ClosestPoint(lineA.Value.From), plane.Value.ClosestPoint(lineA.Value.To));
                    lineB = new Line(plane.Value.ClosestPoint(lineB.Value.From), plane.Value.ClosestPoint(lineB.Value.To));
                }

                // LineLine gives the parameters of the closest points on the two infinite lines,
                // and fails for parallel lines. The plane is centred midway between them, with X
                // along line A and Y toward line B. Example: A from (1,0,0) to (2,0,0) and B from
                // (0,1,0) to (0,3,0) give a = -1 and b = -0.5. Both points are at the world
                // origin, which becomes the centre.
                if (Intersection.LineLine(lineA.Value, lineB.Value, out double a, out double b))
                {
                    pln = new Plane(0.5 * (lineA.Value.PointAt(a) + lineB.Value.PointAt(b)), lineA.Value.Direction, lineB.Value.Direction);
                }
                else if (lineA.Value.From != lineB.Value.From && lineA.Value.To != lineB.Value.To)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input lines should not be parallel.");
                    return;
                }
                else
                {
                    // For the accepted parallel case, the plane comes from line A itself and is
                    // re-centred at line A's midpoint.
                    if (lineA.Value.TryGetPlane(out pln))
                    {
                        pln = new Plane(0.5 * (lineA.Value.From + lineA.Value.To), pln.XAxis, pln.YAxis);
                    }
                }

                // Both lines are flattened onto the final plane so the centre and both leg ends
                // lie in it before the dimension is adjusted.
                lineA = new Line(pln.ClosestPoint(lineA.Value.From), pln.ClosestPoint(lineA.Value.To));
                lineB = new Line(pln.ClosestPoint(lineB.Value.From), pln.ClosestPoint(lineB.Value.To));

                // The plane origin is the vertex, and the To end of each line fixes its leg, so
                // line orientation matters. The supplied point sets where the dimension arc
                // passes.
                if (cornerPoint.HasValue)
                {
                    angularDimension.AdjustFromPoints(pln, pln.Origin, lineA.Value.To, lineB.Value.To, cornerPoint.Value);
                }
                else
                {
                    // With no location point, an arc is built from the legs instead. The normal of
                    // the two directions, together with vectors perpendicular to the
                    // vertex-to-A-end vector, decides which way the plane's Y axis points.
                    var normal = Vector3d.CrossProduct(lineA.Value.Direction, lineB.Value.Direction);

                    var v0 = lineA.Value.To - pln.Origin;
                    var v1 = GH_AnnotationBase.PerpVector(v0, Rhino.RhinoMath.ZeroTolerance);
                    var v2 = Vector3d.CrossProduct(v0, v1);

                    normal.Unitize();

                    // Parallel legs give a zero normal, and then the plane from the intersection
                    // step is kept as it is.
                    if (!normal.IsZero)
                    {
                        // A normal with no Z component means the legs span a vertical plane. Y is
                        // then taken from normal × world X, with its sign picked from the dot
                        // product with v1.
                        if (Math.Abs(normal.Z) < Rhino.RhinoMath.ZeroTolerance)
                        {
                            v1.Unitize();

                            var t = v1 * normal;
                            var v = Vector3d.CrossProduct(normal, Vector3d.XAxis);
                            pln = new Plane(pln.Origin, lineA.Value.Direction, t < 0.0 ? v : -v);
                        }
                        else
                        {
                            // Otherwise Y follows line B's direction, flipped when v2 · normal is
                            // not positive. In both branches X stays along line A.
                            v2.Unitize();

                            var t = v2 * normal;
                            var v = lineB.Value.Direction;
                            pln = new Plane(pln.Origin, lineA.Value.Direction, t > 0.0 ? v : -v);
                        }
                    }

                    // The radius reaches the farther leg end. Ends at distances 2 and 5 from the
                    // vertex give a radius of 5.
                    var radius = Math.Max(lineA.Value.To.DistanceTo(pln.Origin), lineB.Value.To.DistanceTo(pln.Origin));

                    // Plane coordinates of each leg end give its polar angle through Atan2, in the
                    // range -π to π.
                    pln.ClosestParameter(lineA.Value.To, out double u0, out double v00);
                    pln.ClosestParameter(lineB.Value.To, out double u1, out double v01);

                    var angle = new Interval(Math.Atan2(v00, u0), Math.Atan2(v01, u1));
                    // When the end angle is below the start, 2π is added so the interval
                    // increases. Example: start 2.356 (135°) and end -1.571 (-90°) become 2.356 to
                    // 4.712, a 135° sweep whose midpoint is at 3.534.
                    angle = new Interval(angle.T0, angle.T1 < angle.T0 ? Math.PI * 2.0 + angle.T1 : angle.T1);

                    var arc = new Arc(new Circle(pln, radius), angle);

                    // The arc midpoint serves as the dimension location. If AdjustFromPoints
                    // fails, only the plane is applied.
                    if (!angularDimension.AdjustFromPoints(pln, pln.Origin, lineA.Value.To, lineB.Value.To, arc.MidPoint))
                    {
                        angularDimension.Plane = pln;
                    }
                }

                // Overrides carried by the incoming dimension, or null when there is none.
                var overrides = (dimension as GH_AnnotationBase)?.Overrides;

                if (AnyHasValue(textSettings, dimensionSettings, arrowSettings, unitsSettings, toleranceSettings))
                {
                    // Starts from the existing overrides converted to attributes, or from fresh
                    // attributes. Only the settings supplied now replace their counterparts; the
                    // rest keep their earlier values.
                    var ann = overrides?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();

                    if (textSettings != null)
                    {
                        ann.TextSettings = textSettings;
                    }

                    if (dimensionSettings != null)
                    {
                        ann.DimensionSettings = dimensionSettings;
                    }

                    if (arrowSettings != null)
                    {
                        ann.ArrowSettings = arrowSettings;
                    }

                    if (unitsSettings != null)
                    {
                        ann.UnitsSettings = unitsSettings;
                    }

                    if (toleranceSettings != null)
                    {
                        ann.ToleranceSettings = toleranceSettings;
                    }
                    
                    overrides = ann;
                }

                // The result is wrapped with the supplied style, falling back to the incoming
                // dimension's style; both may be null.
                dimension = new GH_AngularDimension(angularDimension, style ?? (dimension as GH_AnnotationBase)?.Style);

                // Null overrides leave whatever the new wrapper holds.
                if (overrides != null)
                {
                    dimension.Overrides = overrides;
                }

                // Null text leaves the text untouched.
                if (plainText != null)
                {
                    dimension.PlainText = plainText;
                }

                // A dimension flagged as wrapped is wrapped again after its text and settings may
                // have changed.
                if (dimension?.Value?.TextIsWrapped == true)
                {
                    dimension.Value.WrapText();
                }
            }

            // A null dimension here, with nothing built and nothing passed in, leaves every output
            // unset. Each value is handed over as a lambda in outputs table order. The settings
            // outputs read from Overrides and are null when the dimension has no overrides.
            if (dimension != null)
            {
                int j = 0;
                TrySetData(DA, outputs[j++].Param.Name, () => dimension);
                TrySetData(DA, outputs[j++].Param.Name, () => dimension.Value.Plane);
                TrySetData(DA, outputs[j++].Param.Name, () => dimension.Line1);
                TrySetData(DA, outputs[j++].Param.Name, () => dimension.Line2);
                TrySetData(DA, outputs[j++].Param.Name, () => dimension.DimlinePoint);
                TrySetData(DA, outputs[j++].Param.Name, () => dimension.PlainText);
                TrySetData(DA, outputs[j++].Param.Name, () => dimension.Style);
                TrySetData(DA, outputs[j++].Param.Name, () => dimension.Overrides?.TextSettings);
                TrySetData(DA, outputs[j++].Param.Name, () => dimension.Overrides?.DimensionSettings);
                TrySetData(DA, outputs[j++].Param.Name, () => dimension.Overrides?.ArrowSettings);
                TrySetData(DA, outputs[j++].Param.Name, () => dimension.Overrides?.UnitsSettings);
                TrySetData(DA, outputs[j++].Param.Name, () => dimension.Overrides?.ToleranceSettings);
            }
        }
    }
}
