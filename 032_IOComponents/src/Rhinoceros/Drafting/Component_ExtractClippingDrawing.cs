using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper;
using Rhino.Geometry;
using Rhino.DocObjects;
using Telledor.Extensions.GrasshopperExtensions;
using Rhino.DocObjects.Tables;
using IOComponents.Properties;
using Rhino;
using Rhino.Collections;
using IOComponents.Utils;
#if !RHINO7
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Model;
#else
using Grasshopper.Kernel.Types.Rhinoceros;
#endif
namespace IOComponents.Rhinoceros.Drafting
{
    public class Component_ExtractClippingDrawing : ZuiComponent
    {
        #region Fields
        private ModelObject label = null;
        List<ModelObject> cutObjects = new List<ModelObject>();
        List<ModelObject> points = new List<ModelObject>();
        List<ModelObject> curves = new List<ModelObject>();
        List<ModelObject> hatches = new List<ModelObject>();
        List<ModelObject> hatchBoundaries = new List<ModelObject>();
        List<ModelObject> surfaces = new List<ModelObject>();
        List<ModelObject> visibleLines = new List<ModelObject>();
        List<ModelObject> visibleNotCutLines = new List<ModelObject>();
        List<ModelObject> tangentVisibleLines = new List<ModelObject>();
        List<ModelObject> hiddenLines = new List<ModelObject>();
        List<ModelObject> tangentHiddenLines = new List<ModelObject>();
        List<ModelObject> silhouetteLines = new List<ModelObject>();
        ViewportInfo view = new ViewportInfo();
        #endregion

        #region Constructor
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Clipping Plane",
                NickName = "Cp",
                Description = "The clipping plane used to extract the sections and background geometry"
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Projection",
                NickName = "P",
                Description = $"View Projection: \r\n" +
                $"{(int)ProjectionType.Parallel}) Parallel\r\n" +
                $"{(int)ProjectionType.ParallelReflected}) Parallel Reflected\r\n" +
                $"{(int)ProjectionType.Perspective}) Perspective"
            }.SetDefaultValue(0), ParamRelevance.Binding),
            new ParamDefinition(new Param_Number()
            {
                Name = "Lens Length",
                NickName = "Ll",
                Description =
                "When the projection mode is set to `Perspective`, this parameter specifies the lens length used in the view projection.\r\n" +
                "When the projection mode is `Parallel`, this parameter is ignored.\r\n" +
                "If no value is provided, a default lens length of 50.0 mm will be used."
            }.SetDefaultValue(50.0), ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Objects",
                NickName = "O",
                Access = GH_ParamAccess.list,
                Description = "The model objects to be clipped",
                Hidden = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Attributes",
                NickName = "A",
                Description =
                $"Attributes Source: \r\n" +
                $"{(int)AttributesSource.ByOutputLayers}) By Output Layers\r\n" +
                $"{(int)AttributesSource.BySourceLayers}) By Source Layers\r\n" +
                $"{(int)AttributesSource.ByInputObjects}) By Input Objects"
            }.SetDefaultValue(0), ParamRelevance.Binding),
            new ParamDefinition(new Param_Point()
            {
                Name = "Ref Point",
                NickName = "Pt",
                Description = "A reference point to be used when transforming the drawing from the clipping plane to the target placement plane.",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Plane()
            {
                Name = "Placement",
                NickName = "Pl",
                Description = "The target plane on which the curves will be drawn. If empty, the section and background curves will be projected to the clipping plane.",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Update",
                NickName = "U",
                Description = "When true, the clipped drawing will be updated every time the component runs."
            }.SetDefaultValue(false), ParamRelevance.Secondary),
        };

        private class CustomAttributes : ExpireButtonAttributes
        {
            public CustomAttributes(ZuiComponent owner) : base(owner)
            {
            }

            protected override string DisplayText => "Update";

            protected override bool Visible => this.Owner.Params.IndexOfInputParam("Update") < 0;
        }

        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Label",
                NickName = "L",
                Description= "A label which displays the name of the clipping plane. The label style (i.e. dot or text) is taken from the clipping plane attributes.",
            },ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Points",
                NickName = "P",
                Access = GH_ParamAccess.list,
                Description = "The point intersections between curves and the clipping plane",
            },ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Curves",
                NickName = "C",
                Access = GH_ParamAccess.list,
                Description = "The planar boundary curves of each object in the clipped section",
            },ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Hatches",
                NickName = "H",
                Access = GH_ParamAccess.list,
                Description = "The filled regions (i.e. hatches) of each clipped section",
            },ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Hatch Boundaries",
                NickName = "Hb",
                Access = GH_ParamAccess.list,
                Description = "The boundary curves of each filled region (i.e. hatches)",
            },ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Surfaces",
                NickName = "S",
                Access = GH_ParamAccess.list,
                Description = "The planar surface of each closed boundary",
            },ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Visible",
                NickName = "V",
                Access = GH_ParamAccess.list,
                Description = "The visible background curves projected to the clipping plane",
            },ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Visible Not Cut",
                NickName = "Vnc",
                Access = GH_ParamAccess.list,
                Description = "The visible background curves that did not intersect the clipping plane",
            },ParamRelevance.Secondary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Tangent Visible",
                NickName = "Tv",
                Access = GH_ParamAccess.list,
                Description = "The visible tangent background curves projected to the clipping plane",
            },ParamRelevance.Secondary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Hidden",
                NickName = "H",
                Access = GH_ParamAccess.list,
                Description = "The hidden background curves projected to the clipping plane",
            },ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Tangent Hidden",
                NickName = "Th",
                Access = GH_ParamAccess.list,
                Description = "The hidden tagent background curves projected to the clipping plane",
            },ParamRelevance.Secondary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Silhouette",
                NickName = "S",
                Access = GH_ParamAccess.list,
                Description = "The silhouette background curves projected to the clipping plane",
            },ParamRelevance.Primary),
        };

        private const string DefaultSectionLayerName = "::Section::";
        private const string DefaultProjectionLayerName = "::Background::";
        public override GH_Exposure Exposure => GH_Exposure.quinary;
        public Component_ExtractClippingDrawing() : base(
            "Extract Clipped Drawing",
            "Extract Drawing",
            "Create a 2D drawing by extracting the sections and background geometry from a clipping plane.",
            ModuleOptions.ComponentsCategory,
            ModuleOptions.DraftingSubcategory)
        {

        }
        #endregion

        #region Properties
        public override Guid ComponentGuid => new Guid("{441f6e4d-0e6c-4314-89fb-de472fae58c4}");

        protected override Bitmap Icon => Resources.CreateClippingDrawing_24x24;

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        #endregion

        #region Methods
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();
            // Fix named values
            int lensLengthIndex = Params.IndexOfInputParam("Lens Length");
            if (lensLengthIndex >= 0)
            {
                var param = Params.Input[lensLengthIndex] as Param_Number;
                if (param is object)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("Fish Eye (12mm)", 12.0);
                    param.AddNamedValue("Wide Angle (24mm)", 24.0);
                    param.AddNamedValue("Wide Angle (35mm)", 35.0);
                    param.AddNamedValue("Standard (50mm)", 50.0);
                    param.AddNamedValue("Telephoto (85mm)", 85.0);
                }
            }
            int projectionIndex = Params.IndexOfInputParam("Projection");
            if (projectionIndex >= 0)
            {
                var param = Params.Input[projectionIndex] as Param_Integer;
                if (param is object)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("Parallel", (int)ProjectionType.Parallel);
                    param.AddNamedValue("Parallel Reflected", (int)ProjectionType.ParallelReflected);
                    param.AddNamedValue("Perspective", (int)ProjectionType.Perspective);
                }
            }
            int attributesIndex = Params.IndexOfInputParam("Attributes");
            if (attributesIndex >= 0)
            {
                var param = Params.Input[attributesIndex] as Param_Integer;
                if (param is object)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("By Output Layers", (int)AttributesSource.ByOutputLayers);
                    param.AddNamedValue("By Source Layers", (int)AttributesSource.BySourceLayers);
                    param.AddNamedValue("By Input Objects", (int)AttributesSource.ByInputObjects);
                }
            }
        }

        private string GetRootLayerName(ModelObject clippingPlane)
        {
            string root = "Clipped Drawing";
            if (clippingPlane is null)
                return root;
            if (String.IsNullOrEmpty(clippingPlane.Name))
                return root;
            return clippingPlane.Name.ToString().Trim();
        }

        private void InflateFlatBox(ref BoundingBox box)
        {
            if (!box.IsValid)
                return;

            Vector3d diagonal = box.Diagonal;
            double min = diagonal.MinimumCoordinate;
            if (min > Rhino.RhinoMath.SqrtEpsilon)
                return;

            double max = diagonal.MaximumCoordinate;
            min = 0.1 * max;
            if (min <= Rhino.RhinoMath.SqrtEpsilon)
                min = 0.1;

            if (diagonal.X <= min)
            {
                Point3d p = box.Min;
                p.X -= min;
                box.Min = p;

                p = box.Max;
                p.X += min;
                box.Max = p;
            }
            if (diagonal.Y <= min)
            {
                Point3d p = box.Min;
                p.Y -= min;
                box.Min = p;

                p = box.Max;
                p.Y += min;
                box.Max = p;
            }
            if (diagonal.Z <= min)
            {
                Point3d p = box.Min;
                p.Z -= min;
                box.Min = p;

                p = box.Max;
                p.Z += min;
                box.Max = p;
            }
        }

        private ModelLayer GetOrCreateLayer(RhinoDoc doc, string layerName, Action<ModelLayer.Attributes> setup = null)
        {
            if (string.IsNullOrEmpty(layerName))
                return null;
            if (doc is null)
            {
                var attr = new ModelLayer.Attributes
                {
                    Path = layerName
                };
                if (setup is object)
                    setup(attr);
                return attr;
            }
                
            var layerIndex = doc.Layers.FindByFullPath(layerName, -1);
            if (layerIndex >= 0)
                return ModelLayer.FromIndex(doc, layerIndex);
            else 
            {
                var attr = new ModelLayer.Attributes
                {
                    Path = layerName
                };
                if (setup is object)
                    setup(attr);
                return attr;
            }
        }

        private void ReorientDrawing(
            Plane source,
            Plane target,
            Point3d? refPoint,
            List<ModelObject> points,
            List<ModelObject> curves,
            List<ModelObject> hatchBoundaries,
            List<ModelObject> hatches,
            List<ModelObject> surfaces,
            List<ModelObject> visibleLines,
            List<ModelObject> visibleNotCutLines,
            List<ModelObject> tangentVisibleLines,
            List<ModelObject> hiddenLines,
            List<ModelObject> tangentHiddenLines,
            List<ModelObject> silhouetteLines,
            ModelObject label)
        {
            if (source == target) return;
            if (!source.IsValid || !target.IsValid) return;

            Transform xform = Transform.PlaneToPlane(source, target);
            
            void TransformGeometry(List<ModelObject> list)
            {
                if (list is null) return;
                foreach (ModelObject m in list)
                {
                    if (m is null) continue;
                    if (m.Attribs is null) continue;
                    m.Attribs.Transform(xform);
                }
            }
            if(refPoint is object)
            {
                var sec = source;
                sec.Origin = refPoint.Value;
                Vector3d vector = sec.ClosestPoint(source.Origin) - refPoint.Value;
                xform = xform * Transform.Translation(vector);
            }
            TransformGeometry(points);
            TransformGeometry(curves);
            TransformGeometry(hatchBoundaries);
            TransformGeometry(hatches);
            TransformGeometry(surfaces);
            TransformGeometry(visibleLines);
            TransformGeometry(visibleNotCutLines);
            TransformGeometry(tangentVisibleLines);
            TransformGeometry(hiddenLines);
            TransformGeometry(tangentHiddenLines);
            TransformGeometry(silhouetteLines);

            if (label is object && label.Attribs is object)
                label.Attribs.Transform(xform);
        }

        private ModelObject ComputeLabel(ModelObject[] objs, ModelObject sectioner, AttributesSource attributesSource)
        {
            var sectionPlane = sectioner?.Attribs.Geometry as GH_ClippingPlane;
            if (sectionPlane is null)
                return null;
            // Get text
            var labelStyle = sectionPlane.LabelStyle;
            if (labelStyle == SectionLabelStyle.None)
                return null;
            if (string.IsNullOrEmpty(sectioner.Name))
                return null;

            var labelAttributes = new ModelObject.Attributes();
            var rootLayerName = GetRootLayerName(sectioner);
            var userTextKey = (!string.IsNullOrEmpty(sectioner.Name)) ? sectioner.Name.ToString() : "Unnamed Clipping Plane";
            var bbox = BoundingBox.Empty;
            foreach (var obj in objs)
            {
                var objBox = obj.Geometry.GetBoundingBox(Rhino.Geometry.Transform.Identity);
                if (objBox.IsValid)
                    bbox.Union(objBox);
            }
            InflateFlatBox(ref bbox);
            bbox.Inflate(0.01 * bbox.Diagonal.Length);

            var closestPoint = sectionPlane.Value.Plane.ClosestPoint(bbox.Center);
            if (!sectionPlane.Value.Plane.ExtendThroughBox(bbox, out var clippingX, out var clippingY))
                return null;

            var sectionPlaneLocation = new Plane(closestPoint, sectionPlane.Value.Plane.XAxis, sectionPlane.Value.Plane.YAxis);
            var translation = Transform.Translation(sectionPlaneLocation.YAxis * (0.5 * clippingY.Length + 0.05 * new Rectangle3d(sectionPlaneLocation, clippingX, clippingY).BoundingBox.Diagonal.Length));
            sectionPlaneLocation.Transform(translation);

            var doc = Instances.ActiveRhinoDoc;

            var sectionLayerName = rootLayerName
                + "::Annotations";

            var sectionLayer = GetOrCreateLayer(
                doc,
                sectionLayerName);

            if (attributesSource == AttributesSource.BySourceLayers)
            {
                labelAttributes.Layer = new ModelLayer(doc.Layers.CurrentLayer);
                labelAttributes.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, sectionLayer.Name) });
            }
            else
            {
                labelAttributes.Layer = sectionLayer;
            }
            switch (labelStyle)
            {
                case SectionLabelStyle.Dot:
                    labelAttributes.Geometry = new GH_TextDot(new TextDot(sectioner.Name, sectionPlaneLocation.Origin));
                    break;
                case SectionLabelStyle.Text:

                    var annStyle = sectionPlane.AnnotationStyle;

                    var overrides = new ModelAnnotationStyle.Attributes();
                    overrides.TextSettings = new AnnotationTextSettings.Attributes()
                    {
                        TextHorizontalAlignment = Rhino.DocObjects.TextHorizontalAlignment.Center,
                        TextVerticalAlignment = Rhino.DocObjects.TextVerticalAlignment.BottomOfBoundingBox
                    };

                    var textEntity = new Rhino.Geometry.TextEntity();

                    var ghText = new GH_TextEntity(textEntity, annStyle ?? (ModelAnnotationStyle)textEntity.DimensionStyle);
                    ghText.PlainText = string.IsNullOrEmpty(sectioner.Name) ? rootLayerName : sectioner.Name.ToString();
                    ghText.Value.Plane = sectionPlaneLocation;
                    ghText.Overrides = overrides;

                    labelAttributes.Geometry = new GH_TextEntity(ghText);
                    break;
                default:
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Unsupported label style.");
                    return null;
            }
            return labelAttributes.ToModelData() as ModelObject;
        }

        private void FlipPlane(ref Plane plane)
        {
            var zAxis = plane.ZAxis;
            zAxis.Reverse();
            plane = new Plane(plane.Origin, zAxis);
        }

        private ModelView ViewFromClippingPlane(ModelObject clippingPlane, ProjectionType projection, double? lensLength)
        {
            GH_ClippingPlane ghClippingPlane = null;
            if (clippingPlane is null || clippingPlane.Geometry is null || !(clippingPlane.Geometry is GH_ClippingPlane))
            {
                return null;
            }
            ghClippingPlane = (GH_ClippingPlane)(object)clippingPlane.Geometry;
            if (ghClippingPlane.Value is null || !ghClippingPlane.Value.IsValid)
            {
                return null;
            }
            PlaneSurface planeSurface = ghClippingPlane.Value as PlaneSurface;
            Interval xExtent = planeSurface.GetExtents(0);
            Interval yExtent = planeSurface.GetExtents(1);

            Plane plane = Plane.Unset;
            if (!ghClippingPlane.CastTo(out plane))
                return null;

            Rectangle3d rect = new Rectangle3d(plane, xExtent, yExtent);

            ViewportInfo viewport = new ViewportInfo();
            if (projection == ProjectionType.Parallel)
            {
                viewport.ChangeToParallelProjection(true);
                viewport.SetCameraLocation(plane.Origin);
                viewport.SetCameraDirection(-plane.ZAxis);
                viewport.SetCameraUp(plane.YAxis);
                viewport.TargetPoint = plane.Origin - plane.ZAxis * (rect.BoundingBox.Diagonal.Length * 0.5);
                viewport.SetFrustum(
                    -0.5 * xExtent.Length,
                    0.5 * xExtent.Length,
                    -0.5 * yExtent.Length,
                    0.5 * yExtent.Length,
                    0.001,
                    rect.BoundingBox.Diagonal.Length);
                viewport.SetScreenPort(
                    0,
                    (int)xExtent.Length,
                    (int)yExtent.Length,
                    0,
                    0,
                    1);
            }
            else if (projection == ProjectionType.ParallelReflected)
            {
                FlipPlane(ref plane);
                viewport.ChangeToParallelProjection(true);
                viewport.SetCameraLocation(plane.Origin);
                viewport.SetCameraDirection(-plane.ZAxis);
                viewport.SetCameraUp(plane.YAxis);
                viewport.TargetPoint = plane.Origin - plane.ZAxis * (rect.BoundingBox.Diagonal.Length * 0.5);
                viewport.SetFrustum(
                    -0.5 * xExtent.Length,
                    0.5 * xExtent.Length,
                    -0.5 * yExtent.Length,
                    0.5 * yExtent.Length,
                    0.001,
                    rect.BoundingBox.Diagonal.Length);
                viewport.SetScreenPort(
                    0,
                    (int)xExtent.Length,
                    (int)yExtent.Length,
                    0,
                    0,
                    1);
            }
            else if (projection == ProjectionType.Perspective)
            {
                double length = Math.Abs(lensLength ?? 50.0);
                double frustumAngleXRadians = 2.0 * Math.Atan(24.0 / (2.0 * length));
                double frustumAngleYRadians = 2.0 * Math.Atan(36.0 / (2.0 * length));
                double distanceFromX = (yExtent.Length / 2.0) / Math.Tan(frustumAngleXRadians / 2.0);
                double distanceFromY = (xExtent.Length / 2.0) / Math.Tan(frustumAngleYRadians / 2.0);
                double distance = Math.Max(distanceFromX, distanceFromY);

                viewport.IsPerspectiveProjection = true;
                viewport.SetCameraLocation(plane.Origin + plane.ZAxis * distance);
                viewport.SetCameraDirection(-plane.ZAxis);
                viewport.SetCameraUp(plane.YAxis);
                viewport.FrustumAspect = xExtent.Length / yExtent.Length;
                viewport.Camera35mmLensLength = length;
                viewport.TargetPoint = plane.Origin;
                double left = -xExtent.Length / 2.0;
                double right = xExtent.Length / 2.0;
                double bottom = -yExtent.Length / 2.0;
                double top = yExtent.Length / 2.0;
                double near = distance;
                double far = near + rect.BoundingBox.Diagonal.Length;
                viewport.SetFrustum(
                    left,
                    right,
                    bottom,
                    top,
                    near,
                    far);
                viewport.SetScreenPort(
                    0,
                    (int)xExtent.Length,
                    (int)yExtent.Length,
                    0,
                    0,
                    1);
            }
            return new ModelView(viewport, !string.IsNullOrEmpty(clippingPlane.Name.ToString()) ? clippingPlane.Name.ToString() : "Clipping Plane");

        }

        private void ComputeMake2DDrawing(ModelObject[] objs, ModelObject sectioner, AttributesSource attributesSource, Transform xform, ProjectionType projectionType, double? lensLength, List<ModelObject> visibleLines, List<ModelObject> visibleNotCutLines, List<ModelObject> tangentVisibleLines, List<ModelObject> hiddenLines, List<ModelObject> tangentHiddenLines, List<ModelObject> silhouetteLines, out ViewportInfo viewport)
        {
            if (objs.Length == 0 || sectioner is null)
            {
                viewport = null;
                return;
            }

            viewport = new ViewportInfo();
            if (visibleLines is null && visibleNotCutLines is null && tangentVisibleLines is null && hiddenLines is null && tangentHiddenLines is null && silhouetteLines is null)
                return;

            var doc = Instances.ActiveRhinoDoc;
            var absTolerance = Instances.ActiveRhinoDoc?.ModelAbsoluteTolerance ?? RhinoMath.SqrtEpsilon;
            GH_ClippingPlane ghClippingPlane = null;
            if (sectioner is null || sectioner.Geometry is null || !(sectioner.Geometry is GH_ClippingPlane))
            {
                return;
            }
            ghClippingPlane = (GH_ClippingPlane)(object)sectioner.Geometry;
            if (ghClippingPlane.Value is null || !ghClippingPlane.Value.IsValid)
            {
                return;
            }
            ClippingPlaneSurface clippingPlaneSurface = ghClippingPlane.Value;
            Plane plane = Plane.Unset;
            sectioner.Geometry.CastTo(out plane);
            if (plane == Plane.Unset || !plane.IsValid)
            {
                return;
            }

            var hld = new HiddenLineDrawingParameters();
            hld.AbsoluteTolerance = absTolerance;
            hld.IncludeTangentEdges = true;
            hld.IncludeTangentSeams = true;
            hld.IncludeHiddenCurves = true;
            hld.OccludingSectionOption = true;
            hld.Flatten = true;

            ViewportInfo viewportInfo = ViewFromClippingPlane(sectioner, projectionType, lensLength).ToViewportInfo();
            if (viewportInfo is null || !viewportInfo.IsValid)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Failed to create view from clipping plane.");
                return;
            }

            if (projectionType == ProjectionType.ParallelReflected)
                FlipPlane(ref plane);

            hld.SetViewport(viewportInfo);
            viewport = viewportInfo;
            hld.AddClippingPlane(plane);

            if (clippingPlaneSurface.PlaneDepthEnabled && clippingPlaneSurface.PlaneDepth > RhinoMath.Epsilon)
            {
                var depthPlane = plane.Clone();
                depthPlane.Translate(plane.Normal * clippingPlaneSurface.PlaneDepth);
                hld.AddClippingPlane(depthPlane);
            }

            int size = 0;
            for (int i = 0; i < objs.Length; i++)
            {
                size += AddMake2DGeometry(hld, objs[i], i, Transform.Identity);
            }
            if (size > 0)
            {
                var drawing = HiddenLineDrawing.Compute(hld, true);
                if (drawing is null)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Hidden line drawing failed to compute.");
                    return;
                }

                Transform transform = Transform.PlaneToPlane(Plane.WorldXY, plane);
                var rootLayerName = GetRootLayerName(sectioner);
                var projectionLayerName = rootLayerName + DefaultProjectionLayerName;
                var userTextKey = (!string.IsNullOrEmpty(sectioner.Name)) ? sectioner.Name.ToString() : "Unnamed Clipping Plane";
                if (doc.Linetypes.Find(ModelLinetype.Hidden.Path) < 0)
                    doc.Linetypes.Add(ModelLinetype.Hidden.ToLinetype());

                var visibleVisibleLayer = GetOrCreateLayer(doc, $"{projectionLayerName}Visible");
                var visibleHiddenLayer = GetOrCreateLayer(doc, $"{projectionLayerName}Visible not Sectioned");
                var tangentVisibleLayer = GetOrCreateLayer(doc, $"{projectionLayerName}Tangent Visible");
                var hiddenLayer = GetOrCreateLayer(doc, $"{projectionLayerName}Hidden", (attr) =>
                {
                    attr.DisplayColor = Color.FromArgb(255, 120, 120, 120);
                    attr.Linetype = ModelLinetype.Hidden;
                });
                var tangentHiddenLayer = GetOrCreateLayer(doc, $"{projectionLayerName}Tangent Hidden", (attr) =>
                {
                    attr.DisplayColor = Color.FromArgb(255, 120, 120, 120);
                    attr.Linetype = ModelLinetype.Hidden;
                });
                var silhouetteLayer = GetOrCreateLayer(doc, $"{projectionLayerName}Silhouette");

                foreach (var segment in drawing.Segments)
                {
                    if (segment.Index < 0 || segment.SegmentVisibility == HiddenLineDrawingSegment.Visibility.None)
                        continue;

                    var crv = segment.ParentCurve;
                    if (crv.SilhouetteType == HiddenLineDrawingCurveSilhouetteType.SectionUncut
                        || crv.SilhouetteType == HiddenLineDrawingCurveSilhouetteType.SectionCut)
                        continue;

                    var sourceObj = crv.SourceObject;

                    IGH_GeometricGoo ghCrv = GH_Convert.ToGeometricGoo(segment.CurveGeometry.DuplicateCurve());
                    if (!(ghCrv is null) && ghCrv.IsValid)
                    {
                        ghCrv.Transform(transform);

                        var tangentHiddenAttr = new ModelObject.Attributes();
                        var hiddenAttr = new ModelObject.Attributes();
                        var silhouetteAttr = new ModelObject.Attributes();
                        var tangentVisibleAttr = new ModelObject.Attributes();
                        var visibleAttr = new ModelObject.Attributes();
                        var visibleNotCutAttr = new ModelObject.Attributes();
                        switch (segment.SegmentVisibility)
                        {
                            case HiddenLineDrawingSegment.Visibility.Visible:
                                {
                                    if (crv.SilhouetteType == HiddenLineDrawingCurveSilhouetteType.SectionTangent && tangentVisibleLines is object)
                                    {
                                        if (attributesSource == AttributesSource.BySourceLayers)
                                        {
                                            tangentVisibleAttr = (sourceObj.Tag as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                                            tangentVisibleAttr.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, tangentVisibleLayer.Name) });
                                        }
                                        else if (attributesSource == AttributesSource.ByInputObjects)
                                        {
                                            var modelObject = sourceObj.Tag as ModelObject;
                                            tangentVisibleAttr = modelObject.ToEffectiveAttributes(sectioner: sectioner);
                                            tangentVisibleAttr.RuntimeId = null;
                                        }
                                        if (attributesSource != AttributesSource.BySourceLayers)
                                            tangentVisibleAttr.Layer = tangentVisibleLayer;
                                        tangentVisibleAttr.Geometry = ghCrv;
                                        tangentVisibleLines.Add(tangentVisibleAttr);
                                    }
                                    if (visibleNotCutLines is object && !cutObjects.Any(obj => obj == sourceObj?.Tag))
                                    {
                                        if (attributesSource == AttributesSource.BySourceLayers)
                                        {
                                            visibleNotCutAttr = (sourceObj.Tag as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                                            visibleNotCutAttr.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, visibleHiddenLayer.Name) });
                                        }
                                        else if (attributesSource == AttributesSource.ByInputObjects)
                                        {
                                            var modelObject = sourceObj.Tag as ModelObject;
                                            visibleNotCutAttr = modelObject.ToEffectiveAttributes(sectioner: sectioner);
                                            visibleNotCutAttr.RuntimeId = null;
                                        }
                                        if (attributesSource != AttributesSource.BySourceLayers)
                                            visibleNotCutAttr.Layer = visibleHiddenLayer;
                                        visibleNotCutAttr.Geometry = ghCrv;
                                        visibleNotCutLines.Add(visibleNotCutAttr);
                                    }
                                    if (segment.IsSceneSilhouette)
                                    {
                                        if (silhouetteLines is object)
                                        {
                                            if (attributesSource == AttributesSource.BySourceLayers)
                                            {
                                                silhouetteAttr = (sourceObj.Tag as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                                                silhouetteAttr.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, silhouetteLayer.Name) });
                                            }
                                            if (attributesSource != AttributesSource.BySourceLayers)
                                                silhouetteAttr.Layer = silhouetteLayer;
                                            silhouetteAttr.Geometry = ghCrv;
                                            silhouetteLines.Add(silhouetteAttr);
                                        }
                                        if (visibleLines is object)
                                        {
                                            if (attributesSource == AttributesSource.BySourceLayers)
                                            {
                                                visibleAttr = (sourceObj.Tag as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                                                visibleAttr.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, visibleVisibleLayer.Name) });
                                            }
                                            else if (attributesSource == AttributesSource.ByInputObjects)
                                            {
                                                var modelObject = sourceObj.Tag as ModelObject;
                                                visibleAttr = modelObject.ToEffectiveAttributes(sectioner: sectioner);
                                                visibleAttr.RuntimeId = null;
                                            }
                                            if (attributesSource != AttributesSource.BySourceLayers)
                                                visibleAttr.Layer = visibleVisibleLayer;
                                            visibleAttr.Geometry = ghCrv;
                                            visibleLines.Add(visibleAttr);
                                        }
                                    }
                                    else if (visibleLines is object)
                                    {
                                        if (attributesSource == AttributesSource.BySourceLayers)
                                        {
                                            visibleAttr = (sourceObj.Tag as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                                            visibleAttr.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, visibleVisibleLayer.Name) });
                                        }
                                        else if (attributesSource == AttributesSource.ByInputObjects)
                                        {
                                            var modelObject = sourceObj.Tag as ModelObject;
                                            visibleAttr = modelObject.ToEffectiveAttributes(sectioner: sectioner);
                                            visibleAttr.RuntimeId = null;
                                        }
                                        if (attributesSource != AttributesSource.BySourceLayers)
                                            visibleAttr.Layer = visibleVisibleLayer;
                                        visibleAttr.Geometry = ghCrv;
                                        visibleLines.Add(visibleAttr);
                                    }
                                }
                                break;
                            case HiddenLineDrawingSegment.Visibility.Hidden:
                                {
                                    if (crv.SilhouetteType == HiddenLineDrawingCurveSilhouetteType.SectionTangent && tangentHiddenLines is object)
                                    {
                                        if (attributesSource == AttributesSource.BySourceLayers || attributesSource == AttributesSource.ByInputObjects)
                                        {
                                            tangentHiddenAttr = (sourceObj.Tag as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                                            tangentHiddenAttr.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, tangentHiddenLayer.Name) });
                                            tangentHiddenAttr.Drafting = new ObjectDrafting.Attributes
                                            {
                                                Linetype = ModelLinetype.Hidden
                                            };
                                            tangentHiddenAttr.Display = new ObjectDisplay.Attributes
                                            {
                                                Color = new ObjectDisplayColor.Value(ObjectColorSource.ColorFromObject, Color.FromArgb(255, 120, 120, 120))
                                            };
                                        }
                                        if (attributesSource != AttributesSource.BySourceLayers)
                                            tangentHiddenAttr.Layer = tangentHiddenLayer;
                                        tangentHiddenAttr.Geometry = ghCrv;
                                        tangentHiddenLines.Add(tangentHiddenAttr);
                                    }
                                    else if (hiddenLines is object)
                                    {
                                        if (attributesSource == AttributesSource.BySourceLayers || attributesSource == AttributesSource.ByInputObjects)
                                        {
                                            hiddenAttr = (sourceObj.Tag as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                                            hiddenAttr.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, hiddenLayer.Name) });
                                            hiddenAttr.Drafting = new ObjectDrafting.Attributes
                                            {
                                                Linetype = ModelLinetype.Hidden
                                            };
                                            hiddenAttr.Display = new ObjectDisplay.Attributes
                                            {
                                                Color = new ObjectDisplayColor.Value(ObjectColorSource.ColorFromObject, Color.FromArgb(255, 120, 120, 120))
                                            };
                                        }
                                        if (attributesSource != AttributesSource.BySourceLayers)
                                            hiddenAttr.Layer = hiddenLayer;
                                        hiddenAttr.Geometry = ghCrv;
                                        hiddenLines.Add(hiddenAttr);
                                    }
                                }
                                break;
                        }

                    }
                }
            }
        }

        private int AddMake2DGeometry(HiddenLineDrawingParameters hld, ModelObject modelObject, int index, Transform xform)
        {
            int cnt = 0;
            var geometry = modelObject?.Geometry;
            var ghInsRef = geometry as GH_InstanceReference;
            if (ghInsRef is object)
            {
                var insDef = ghInsRef.InstanceDefinition;
                if (insDef is object && !(insDef.Objects is null))
                {
                    var ghIns = ghInsRef;
                    Transform trans = xform * ghIns.ModelTransform;
                    foreach (var prObj in insDef.Objects)
                    {
                        if (prObj is null)
                            continue;
                        cnt += AddMake2DGeometry(hld, prObj, index, trans);
                    }
                }
                return cnt;
            }
            GeometryBase geoBase = null;
            if (geometry is GH_Extrusion ghExt)
                geoBase = ghExt.Value.ToBrep();
            else if (geometry is GH_SubD ghSubD)
                geoBase = ghSubD.Value.ToBrep();
            else
                geoBase = GH_Convert.ToGeometryBase(geometry);

            if (geoBase is null)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, string.Format("Data of type {0} could not be converted into Rhino geometry.", geometry.TypeName));
                return 0;
            }
            bool result = hld.AddGeometry(geoBase, xform, modelObject, true);
            if (!result)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, string.Format("Geometry of type {0} is not supported for hidden line drawings.", geoBase.GetType().Name));
                return 0;
            }
            return 1;
        }

        /// <summary>
        /// Checks if parameter range is defined over closed curve's start and end points
        /// </summary>
        private static bool AreParametersOnSeam(Curve curve, double t0, double t1)
        {
            if (!curve.IsClosed)
                return false;

            var domain = curve.Domain;
            var delta0 = Math.Min(Math.Abs(domain.T0 - t0), Math.Abs(domain.T1 - t0));
            var delta1 = Math.Min(Math.Abs(domain.T0 - t1), Math.Abs(domain.T1 - t1));

            if (delta0 > RhinoMath.ZeroTolerance)
                return false;

            if (delta1 > RhinoMath.ZeroTolerance)
                return false;

            return true;
        }

        private static Point3d[] FindCurvePlaneIntersections(object geometry, Plane plane, double tolerance)
        {
            Curve curve = null;
            if (GH_Convert.ToCurve(geometry, ref curve, GH_Conversion.Both))
            {
                var intersect = Rhino.Geometry.Intersect.Intersection.CurvePlane(curve, plane, tolerance);
                if (!(intersect is null) && intersect.Count > 0)
                {
                    var list = new List<Point3d>(intersect.Count);
                    for (int i = 0; i < intersect.Count; i++)
                    {
                        if (i > 0 && i == intersect.Count - 1)
                        {
                            if (AreParametersOnSeam(curve, intersect[0].ParameterA, intersect[i].ParameterA))
                            {
                                // Ignore point at seam
                                continue;
                            }
                        }
                        list.Add(intersect[i].PointA);
                        if (intersect[i].IsOverlap)
                        {
                            list.Add(intersect[i].PointA2);
                        }
                    }

                    return list.ToArray();
                }
            }
            return null;
        }

        private void ComputeSectionDrawing(
            ModelObject obj,
            ModelObject sectioner,
            AttributesSource attributesSource,
            Transform xform,
            List<ModelObject> points,
            List<ModelObject> curves,
            List<ModelObject> hatchBoundaries,
            List<ModelObject> hatches,
            List<ModelObject> surfaces)
        {
            if (obj is null || sectioner is null)
                return;
            var doc = Instances.ActiveRhinoDoc;
            Curve[] curveIntersections = null;
            Point3d[] pointIntersections = null;
            var absTolerance = Instances.ActiveRhinoDoc?.ModelAbsoluteTolerance ?? RhinoMath.SqrtEpsilon;
            var plane = (sectioner.Geometry as GH_ClippingPlane).Value.Plane;
            var transform = xform;
            transform.TryGetInverse(out var inv);
            plane.Transform(inv);
            var something = obj.Geometry?.Boundingbox;
            if (something is null)
            {
                return;
            }
            var bbox = something.Value;
            if (bbox.IsDegenerate(absTolerance) > 0 || bbox.IsDegenerate(absTolerance) < 4)
                InflateFlatBox(ref bbox);

            // Inflate bbox
            bbox.Inflate(5);
            var planeSurface = PlaneSurface.CreateThroughBox(plane, bbox);

            if (planeSurface is null || !planeSurface.IsValid)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Failed to create section plane surface.");
                return;
            }
            switch (obj?.Geometry)
            {
                // Find intersections
                case GH_Arc _:
                case GH_Circle _:
                case GH_Line _:
                case GH_Rectangle _:
                case GH_Curve _:
                    pointIntersections = FindCurvePlaneIntersections(obj.Geometry, plane, absTolerance);
                    break;
                case GH_Brep ghBrep:
                    Rhino.Geometry.Intersect.Intersection.BrepPlane(ghBrep.Value, plane, absTolerance, true, out curveIntersections, out pointIntersections);
                    break;
                case GH_Box ghBoxBrep:
                    var box = ghBoxBrep.Value;
                    Rhino.Geometry.Intersect.Intersection.BrepPlane(box.ToBrep(), plane, absTolerance, true, out curveIntersections, out pointIntersections);
                    break;
                case GH_Surface ghSurf:
                    Rhino.Geometry.Intersect.Intersection.BrepPlane(ghSurf.Value, plane, absTolerance, true, out curveIntersections, out pointIntersections);
                    break;
                case GH_Extrusion ghExt:
                    Rhino.Geometry.Intersect.Intersection.BrepPlane(ghExt.Value.ToBrep(), plane, absTolerance, true, out curveIntersections, out pointIntersections);
                    break;
                case GH_SubD ghSubD:
                    Rhino.Geometry.Intersect.Intersection.BrepPlane(ghSubD.Value.ToBrep(), plane, absTolerance, true, out curveIntersections, out pointIntersections);
                    break;
                case GH_Mesh ghMesh:
                    var polylines = Rhino.Geometry.Intersect.Intersection.MeshPlane(ghMesh.Value, null, plane, absTolerance * Rhino.Geometry.Intersect.Intersection.MeshIntersectionsTolerancesCoefficient);
                    curveIntersections = polylines?.Select(x => new PolylineCurve(x)).ToArray();
                    break;
                case GH_InstanceReference ghInsRef:
                    var insDef = ghInsRef.InstanceDefinition;
                    if (insDef is object)
                    {
                        var ghIns = ghInsRef;
                        Transform trans = xform * ghIns.ModelTransform;
                        foreach (var prObj in insDef.Objects)
                        {
                            ComputeSectionDrawing(prObj, sectioner, attributesSource, trans, points, curves, hatchBoundaries, hatches, surfaces);
                        }
                    }
                    return;
                case GH_GeometryGroup ghGroup:
                    foreach (var geo in ghGroup.Objects)
                    {
                        var modelObj = (new ModelObject.Attributes()
                        {
                            Geometry = GH_Convert.ToGeometricGoo(geo)
                        });
                        ComputeSectionDrawing(modelObj, sectioner, attributesSource, xform, points, curves, hatchBoundaries, hatches, surfaces);
                    }
                    return;
                default:
                    pointIntersections = FindCurvePlaneIntersections(obj.Geometry, plane, absTolerance);
                    break;
            }
            // Try to join and close brep faces
            if (curveIntersections is object && curveIntersections.Length > 0)
                curveIntersections = Curve.JoinCurves(curveIntersections, absTolerance);
            if ((curveIntersections is null || curveIntersections.Length == 0) && (pointIntersections is null || pointIntersections.Length == 0))
                return;
            curveIntersections ??= new Curve[0];
            cutObjects.Add(obj);

            var style = obj.EffectiveSectionStyle(sectioner: sectioner);
            var rootLayerName = this.GetRootLayerName(sectioner);
            var sectionLayerName = rootLayerName
            + DefaultSectionLayerName;
            var userTextKey = (!(string.IsNullOrEmpty(sectioner.Name))) ? sectioner.Name.ToString() : "Unnamed Clipping Plane";

            // Create points
            if (pointIntersections is object && pointIntersections.Length > 0 && points is object)
            {
                var pointLayer = this.GetOrCreateLayer(
                    doc,
                    sectionLayerName + "Points");

                for (int i = 0; i < pointIntersections.Length; i++)
                {
                    var pointInt = pointIntersections[i];
                    var pt = new GH_Point(pointInt);
                    var attr = new ModelObject.Attributes();
                    if (attributesSource == AttributesSource.BySourceLayers)
                    {
                        attr = (obj as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                        attr.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, pointLayer.Name) });
                    }
                    else if (attributesSource == AttributesSource.ByInputObjects)
                    {
                        attr = obj.ToEffectiveAttributes(sectioner: sectioner);
                        attr.RuntimeId = null;
                    }
                    if (attributesSource != AttributesSource.BySourceLayers)
                        attr.Layer = pointLayer;
                    attr.Geometry = pt;

                    points.Add(attr);
                }
            }

            var sectionCurvesLayer = this.GetOrCreateLayer(
                     doc,
                     sectionLayerName + "Curves");
            var sectionSurfacesLayer = this.GetOrCreateLayer(
                     doc,
                     sectionLayerName + "Surfaces");
            var hatchLayer = this.GetOrCreateLayer(
                     doc,
                     sectionLayerName + "Hatches");
            var boundaryLayer = this.GetOrCreateLayer(
                     doc,
                     sectionLayerName + "Hatch Boundaries");
            ObjectDrafting.Attributes hatchDrafting = new ObjectDrafting.Attributes();
            ObjectDisplay.Attributes hatchDisplay = new ObjectDisplay.Attributes();
            ObjectDrafting.Attributes attributes = new ObjectDrafting.Attributes();
            ObjectDisplay.Attributes attributes2 = new ObjectDisplay.Attributes();
            if (attributesSource == AttributesSource.BySourceLayers)
            {
                var sourceAttributes = (obj as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                hatchDrafting = (sourceAttributes.Drafting?.ToAttributes()).Value;
                hatchDisplay = (sourceAttributes.Display?.ToAttributes()).Value;
                attributes = (sourceAttributes.Drafting?.ToAttributes()).Value;
                attributes2 = (sourceAttributes.Display?.ToAttributes()).Value;
            }
            else if(attributesSource == AttributesSource.ByInputObjects)
            {
                var effectiveAttributes = obj.ToEffectiveAttributes(sectioner: sectioner);
                hatchDrafting = (effectiveAttributes.Drafting?.ToAttributes()).Value;
                hatchDisplay = (effectiveAttributes.Display?.ToAttributes()).Value;
                attributes = (effectiveAttributes.Drafting?.ToAttributes()).Value;
                attributes2 = (effectiveAttributes.Display?.ToAttributes()).Value;
            }
            if(style is object)
            {
                if (style.BoundaryLinetype.HasValue)
                    attributes.Linetype = style.BoundaryLinetype;
                if (style.BoundaryWidthScale.HasValue)
                    attributes.LineScale = style.BoundaryWidthScale;
                if(style.BoundaryColor.HasValue)
                    attributes2.Color = new ObjectDisplayColor.Value(Rhino.DocObjects.ObjectColorSource.ColorFromObject, style.BoundaryColor.Value);
                if(style.HatchPatternColor.HasValue)
                    hatchDisplay.Color = new ObjectDisplayColor.Value(ObjectColorSource.ColorFromObject, style.HatchPatternColor.Value);
            }
            // Process curves
            if (curves is object)
            {
                foreach (var crv in curveIntersections)
                {
                    var crvModelData = new ModelObject.Attributes();
                    var boundarycrvModelData = new ModelObject.Attributes();
                    if (attributesSource == AttributesSource.BySourceLayers)
                    {
                        crvModelData = (obj as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                        crvModelData.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, boundaryLayer.Name) });
                        boundarycrvModelData = (obj as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                        boundarycrvModelData.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, sectionCurvesLayer.Name) });
                    }
                    else if (attributesSource == AttributesSource.ByInputObjects)
                    {
                        crvModelData = obj.ToEffectiveAttributes(sectioner: sectioner);
                        crvModelData.RuntimeId = null;
                        boundarycrvModelData = obj.ToEffectiveAttributes(sectioner: sectioner);
                        boundarycrvModelData.RuntimeId = null;
                    }
                    if (attributesSource != AttributesSource.BySourceLayers)
                    {
                        boundarycrvModelData.Layer = sectionCurvesLayer;
                        crvModelData.Layer = boundaryLayer;
                    }                      
                    boundarycrvModelData.Geometry = GH_Convert.ToGeometricGoo(crv);
                    curves.Add(boundarycrvModelData);

                    crvModelData.Geometry = GH_Convert.ToGeometricGoo(crv);
                    crvModelData.Drafting = new ObjectDrafting(attributes);
                    crvModelData.Display = new ObjectDisplay(attributes2);

                    if (hatchBoundaries is object)
                        hatchBoundaries.Add(crvModelData);
                }
            }

            // Process hatches

            if (hatches is object || surfaces is object)
            {
                var newCurveIntersections = new Curve[curveIntersections.Length];
                for (int i = 0; i < curveIntersections.Length; i++)
                {
                    var boundaryCurve = curveIntersections[i];
                    if (boundaryCurve is null || !boundaryCurve.IsValid || !boundaryCurve.IsClosed)
                    {
                        continue;
                    }
                    if (curveIntersections.Length > 1)
                    {
                        if (boundaryCurve.ClosedCurveOrientation(plane) == CurveOrientation.Clockwise)
                            boundaryCurve.Reverse();
                    }
                    newCurveIntersections[i] = boundaryCurve;
                }
                newCurveIntersections = newCurveIntersections.Where(c => c is object).ToArray();
                if (newCurveIntersections.Length == 0)
                    return;
                Brep[] breps = Brep.CreatePlanarBreps(newCurveIntersections, absTolerance);
                if (!(breps is null))
                {
                    foreach (var brep in breps)
                    {
                        if (brep.Faces.Count < 1)
                        {
                            continue;
                        }
                        if (surfaces is object)
                        {
                            var srfAttr = new ModelObject.Attributes();
                            if (attributesSource == AttributesSource.BySourceLayers)
                            {
                                srfAttr = (obj as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                                srfAttr.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, sectionSurfacesLayer.Name) });
                            }
                            else if (attributesSource == AttributesSource.ByInputObjects) 
                            {
                                srfAttr = obj.ToEffectiveAttributes(sectioner: sectioner);
                                srfAttr.RuntimeId = null;
                            }
                            if (attributesSource != AttributesSource.BySourceLayers)
                                srfAttr.Layer = sectionSurfacesLayer;
                            srfAttr.Geometry = new GH_Brep(brep);
                            surfaces.Add(srfAttr);
                        }
                    }

                }
                // Create Hatches
                ModelHatchPattern hatchPattern = style?.HatchPattern ?? HatchPattern.Defaults.Solid;
                Hatch[] hatchList = Rhino.Geometry.Hatch.Create(newCurveIntersections, -1, style?.HatchRotation ?? 0.0, style?.HatchScale ?? 1.0, absTolerance);

                if (hatchList is null)
                    return;

                hatchList.ToList().ForEach(hatch =>
                {
                    var hatchAttr = new ModelObject.Attributes();
                    if (attributesSource == AttributesSource.BySourceLayers)
                    {
                        hatchAttr = (obj as ModelContent).ToAttributes(parent: false, transform: false) as ModelObject.Attributes;
                        hatchAttr.UserText = new ModelUserText(new[] { new KeyValuePair<string, string>(userTextKey, hatchLayer.Name) });
                    }
                    else if (attributesSource == AttributesSource.ByInputObjects)
                    {
                        hatchAttr = obj.ToEffectiveAttributes(sectioner: sectioner);
                        hatchAttr.RuntimeId = null;
                    }
                    if (attributesSource != AttributesSource.BySourceLayers)
                        hatchAttr.Layer = hatchLayer;
                    hatchAttr.Geometry = new GH_Hatch(hatch, hatchPattern) { BoundaryVisible = false, BackgroundColor = style?.BackgroundFillColor ?? Color.Transparent };
                    hatchAttr.Display = hatchDisplay;
                    hatchAttr.Drafting = hatchDrafting;
                    if (hatches is object)
                        hatches.Add(hatchAttr);
                });
            }
        }
        #endregion

        #region Collect data
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;
            // Get inputs
            if (!this.TryGetData(DA, inputs[index++].Param.Name, out ModelObject clippingPlane)) return;
            if (!this.TryGetData(DA, inputs[index++].Param.Name, out ProjectionType? projection)) return;
            if (!this.TryGetData(DA, inputs[index++].Param.Name, out double? lensLength)) return;
            if (!this.TryGetDataList(DA, inputs[index++].Param.Name, out ModelObject[] goo)) return;
            if (!this.TryGetData(DA, inputs[index++].Param.Name, out AttributesSource? attributesSource)) return;
            if (!this.TryGetData(DA, inputs[index++].Param.Name, out Point3d? refPoint)) return;
            if (!this.TryGetData(DA, inputs[index++].Param.Name, out GH_Plane ghPlane)) return;
            if (!this.TryGetData(DA, inputs[index++].Param.Name, out bool? update)) return;
            update ??= Attributes is CustomAttributes { Pressed: true } ? true : (bool?)null;
            if (projection.HasValue && !Enum.IsDefined(typeof(ProjectionType), projection))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, string.Format("'{0}' is not a valid projection type value", (int)projection));
                return;
            }
            if (attributesSource.HasValue && !Enum.IsDefined(typeof(AttributesSource), attributesSource))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, string.Format("'{0}' is not a valid attributes source type value", (int)attributesSource));
                return;
            }
            if (update.HasValue && update.Value)
            {
                // Calculate
                GH_ClippingPlane ghClippingPlane = null;
                if (!(clippingPlane.Geometry is GH_ClippingPlane) || !(ghClippingPlane = clippingPlane.Geometry as GH_ClippingPlane).Value.IsValid)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid clipping plane.");
                    return;
                }

                // Process geometry
                cutObjects.Clear();
                points = (this.Params.IndexOfOutputParam(outputs[1].Param.Name) < 0) ? null : new List<ModelObject>();
                curves = (this.Params.IndexOfOutputParam(outputs[2].Param.Name) < 0) ? null : new List<ModelObject>();
                hatches = (this.Params.IndexOfOutputParam(outputs[3].Param.Name) < 0) ? null : new List<ModelObject>();
                hatchBoundaries = (this.Params.IndexOfOutputParam(outputs[4].Param.Name) < 0) ? null : new List<ModelObject>();
                surfaces = (this.Params.IndexOfOutputParam(outputs[5].Param.Name) < 0) ? null : new List<ModelObject>();

                visibleLines = (this.Params.IndexOfOutputParam(outputs[6].Param.Name) < 0) ? null : new List<ModelObject>();
                visibleNotCutLines = (this.Params.IndexOfOutputParam(outputs[7].Param.Name) < 0) ? null : new List<ModelObject>();
                tangentVisibleLines = (this.Params.IndexOfOutputParam(outputs[8].Param.Name) < 0) ? null : new List<ModelObject>();
                hiddenLines = (this.Params.IndexOfOutputParam(outputs[9].Param.Name) < 0) ? null : new List<ModelObject>();
                tangentHiddenLines = (this.Params.IndexOfOutputParam(outputs[10].Param.Name) < 0) ? null : new List<ModelObject>();
                silhouetteLines = (this.Params.IndexOfOutputParam(outputs[11].Param.Name) < 0) ? null : new List<ModelObject>();

                label = (this.Params.IndexOfOutputParam(outputs[0].Param.Name) < 0) ? null : new ModelObject();
                view = new ViewportInfo();
                foreach (var m in goo)
                {
                    ComputeSectionDrawing(m, clippingPlane, attributesSource ?? AttributesSource.ByOutputLayers, Transform.Identity, points, curves, hatchBoundaries, hatches, surfaces);
                }
                ComputeMake2DDrawing(goo, clippingPlane, attributesSource ?? AttributesSource.ByOutputLayers, Transform.Identity, projection ?? ProjectionType.Parallel, lensLength, visibleLines, visibleNotCutLines, tangentVisibleLines, hiddenLines, tangentHiddenLines, silhouetteLines, out view);
                label = this.ComputeLabel(goo, clippingPlane, attributesSource ?? AttributesSource.ByOutputLayers);

                if (ghPlane is object)
                {
                    if (ghPlane.Value.IsValid)
                    {
                        clippingPlane.Geometry.CastTo(out Plane plane);
                        if (plane != Plane.Unset && plane.IsValid)
                        {
                            ReorientDrawing(
                                plane,
                                ghPlane.Value,
                                refPoint,
                                points,
                                curves,
                                hatchBoundaries,
                                hatches,
                                surfaces,
                                visibleLines,
                                visibleNotCutLines,
                                tangentVisibleLines,
                                hiddenLines,
                                tangentHiddenLines,
                                silhouetteLines,
                                label
                            );
                        }
                    }
                }
            }
            // Set outputs
            index = 0;
            this.TrySetData(DA, outputs[index++].Param.Name, () => label);
            this.TrySetDataList(DA, outputs[index++].Param.Name, () => points);
            this.TrySetDataList(DA, outputs[index++].Param.Name, () => curves);
            this.TrySetDataList(DA, outputs[index++].Param.Name, () => hatches);
            this.TrySetDataList(DA, outputs[index++].Param.Name, () => hatchBoundaries);
            this.TrySetDataList(DA, outputs[index++].Param.Name, () => surfaces);
            this.TrySetDataList(DA, outputs[index++].Param.Name, () => visibleLines);
            this.TrySetDataList(DA, outputs[index++].Param.Name, () => visibleNotCutLines);
            this.TrySetDataList(DA, outputs[index++].Param.Name, () => tangentVisibleLines);
            this.TrySetDataList(DA, outputs[index++].Param.Name, () => hiddenLines);
            this.TrySetDataList(DA, outputs[index++].Param.Name, () => tangentHiddenLines);
            this.TrySetDataList(DA, outputs[index++].Param.Name, () => silhouetteLines);
        }
        #endregion
        public override void CreateAttributes()
        {
            m_attributes = new CustomAttributes(this);
        }
    }
}
