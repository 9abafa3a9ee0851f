/*
 * Builds a two-dimensional clipping drawing from a clipping-plane model object and a list of model
 * objects, and outputs it as a block instance. GetInstance reads the inputs into an Instance.
 * ComputeInstance does the work only when Update is true, in this order: plane sections for each
 * object (points, curves, surfaces, hatches), a hidden-line pass for background curves, an
 * annotation pass, a label, the block instance, and optional reorientation onto a target plane.
 * SetInstance writes the block instance out. The section pass must run before the hidden-line
 * pass, because it fills the Instance's cut-object set, which the hidden-line pass reads to split
 * visible curves. The label must come after all geometry, because its placement uses the bounding
 * box of everything collected. Layers are shared through a per-solve cache guarded by a lock.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using Grasshopper.Rhinoceros;
using Rhino;
using Rhino.DocObjects;
using IOComponents.Properties;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Runtime;
using GH_IO.Serialization;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Color = System.Drawing.Color;

namespace IOComponents.Rhinoceros.Drafting
{
    /// <summary>
    /// Parallel component whose per-iteration state is an Instance: GetInstance creates it,
    /// ComputeInstance fills its output lists, and SetInstance publishes its BlockInstance.
    /// </summary>
    public class Component_CreateClippingDrawing : ZuiComponentParallel<Component_CreateClippingDrawing.Instance>
    {
        /// <summary>
        /// GetInstance reads these inputs by position with a running index, so their order here
        /// must match its sequence of reads. For example, index 0 is the clipping plane, index 2
        /// the object list, index 5 the projection and index 9 Update.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] inputs = {
            new ZuiComponent.ParamDefinition(new Param_ModelObject
            {
                Name = "Clipping Plane",
                NickName = "Cp",
                Description = "The clipping plane used to extract the sections and background geometry"
            }, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_String
            {
                Name = "Name",
                NickName = "N",
                Description = "Name of the clipped drawing",
                Optional = true
            }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelObject
            {
                Name = "Objects",
                NickName = "O",
                Description = "The model objects to be included in the clipped drawing.",
                Access = GH_ParamAccess.list,
                Hidden = true
            }, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_ModelLayer
            {
                Name = "Layer",
                NickName = "L",
                Description = "The root layer to assign the block instance of the clipped drawing. If empty, the block instance will be assigned to a Clipping Drawings layer.",
                Optional = true
            }, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_ClippingDrawingSettings
            {
                Name = "Settings",
                NickName = "S",
                Description = "The clipping drawing settings which determine what objects are included in the clipped drawing.",
                Optional = true
            }, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Integer()
                {
                    Name = "Projection",
                    NickName = "P",
                    Description = "View Projection: " +
                                  $"\r\n{(int)ProjectionType.Parallel:D}) Parallel" +
                                  $"\r\n{(int)ProjectionType.Reflected:D}) Reflected" +
                                  $"\r\n{(int)ProjectionType.Perspective:D}) Perspective" +
                                  $"\r\n{(int)ProjectionType.ParallelAndReflected:D}) Parallel and Reflected"
                }.SetDefaultValue((int)ProjectionType.Parallel), ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Number()
                {
                    Name = "Lens Length",
                    NickName = "Ll",
                    Description = "When the projection mode is set to `Perspective`, this parameter specifies the lens length used in the view projection.\r\nWhen the projection mode is `Parallel`, this parameter is ignored.\r\nIf no value is provided, a default lens length of 50.0 mm will be used."
                }.SetDefaultValue(50.0),
                ZuiComponent.ParamRelevance.Secondary) { },
            new ZuiComponent.ParamDefinition(new Param_Point
            {
                Name = "Ref Point",
                NickName = "Pt",
                Description = "A reference point to be used when transforming the drawing from the clipping plane to the target placement plane.",
                Optional = true
            }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Plane
            {
                Name = "Placement",
                NickName = "Pl",
                Description = "The target plane on which the curves will be drawn. If empty, the section and background curves will be projected in place on the clipping plane.",
                Optional = true
            }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Boolean
                {
                    Name = "Update",
                    NickName = "U",
                    Description = "When true, the clipped drawing will be updated every time the component runs."
                }.SetDefaultValue(false),
                ZuiComponent.ParamRelevance.Secondary)
        };

        /// <summary>
        /// One constant serves as the output's name, its one-letter nickname "D", and the key
        /// ComputeInstance uses to check that the output exists before building the block.
        /// </summary>
        private const string _Drawing_ = "Drawing";
        private static readonly ZuiComponent.ParamDefinition[] outputs = {
            new ZuiComponent.ParamDefinition(new Param_ModelObject
                {
                    Name = _Drawing_,
                    NickName = _Drawing_[0].ToString(),
                    Description = "The two dimensional clipped drawing as a block instance."
                },
                ZuiComponent.ParamRelevance.Primary)
        };

        /// <summary>
        /// The component's identity GUID, icon and ribbon exposure; Grasshopper matches saved
        /// definitions to components by this GUID.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.quinary;
        public override Guid ComponentGuid => new Guid("{441f6e4d-0e6c-4314-89fb-de472fae58c4}");
        protected override Bitmap Icon => Resources.CreateClippingDrawing_24x24;
        /// <summary>
        /// Per-solve cache of layers keyed by full path, so every output on the same path shares
        /// one ModelLayer object. GetOrCreateLayer locks on it because parallel iterations can add
        /// to it at the same time, and AfterSolveInstance empties it.
        /// </summary>
        private readonly Dictionary<string, ModelLayer> Layers = new Dictionary<string, ModelLayer>();

        /// <summary>
        /// Path fragments appended to the root layer name. For example, "Clipping Drawings" +
        /// "::Background::" + "Parallel::" + "Visible" gives "Clipping
        /// Drawings::Background::Parallel::Visible", and "Clipping Drawings" + "::Section::" +
        /// "Curves" gives the section curve layer.
        /// </summary>
        private const string DefaultSectionLayerName = "::Section::";
        private const string DefaultProjectionLayerName = "::Background::";
        private const string ParallelPassLayerName = "Parallel::";
        private const string ReflectedPassLayerName = "Reflected::";
        private const string DefaultAnnotationLayerName = "::Annotations::";
        private const string DimensionsLayerName = "Dimensions";
        private const string LeadersLayerName = "Leaders";
        private const string TextLayerName = "Text";
        private const string DotsLayerName = "Dots";
        /// <summary>
        /// User text key under which StampFor records the id of the source object for every emitted
        /// object that has one.
        /// </summary>
        private const string SourceObjectKey = "Source";
        /// <summary>
        /// Plot colour paired with a from-object plot colour source by SetDefaultDrafting and in
        /// the Object-mode hatch branch.
        /// </summary>
        private static readonly ModelColor UnsetPlotColor = Grasshopper.Rhinoceros.ModelColors.ColorNone;
        /// <summary>
        /// Colour given to hidden curves in Source and Object attribute modes, through both the
        /// plot colour and the display colour.
        /// </summary>
        private static readonly ModelColor HiddenGrey = Color.FromArgb(255, 120, 120, 120);
        /// <summary>
        /// Sentinel dictionary keys for silhouette buckets: the shared one collects every
        /// silhouette in unified mode, and the unknown one collects segments that have no source
        /// tag. They are compared by reference, so they never collide with a real model object.
        /// </summary>
        private static readonly object SharedSilhouetteSource = new object();
        private static readonly object UnknownSilhouetteSource = new object();

        // Upper bound for the angle tolerance used when simplifying section curves.
        private const double SimplifyMaxAngleToleranceRadians = 0.02617993877991494;

        /// <summary>
        /// Registers the component's name, nickname, description, category and subcategory with the
        /// base class.
        /// </summary>
        public Component_CreateClippingDrawing()
          : base("Create Clipping Drawing", "Create Drawing", "Create a 2D drawing by extracting the sections and background geometry from a clipping plane.",
                ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Repopulates the preset value lists on the Lens Length, Projection and Attributes inputs.
        /// Each input is looked up by name and skipped when missing or not of the expected
        /// parameter type.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            // Update the pre-populated Lens Length input parameter values and their names.
            var lensIndex = Params.IndexOfInputParam("Lens Length");
            if (lensIndex >= 0)
            {
                if (Params.Input[lensIndex] is Param_Number lens
                    && lens is not null)
                {
                    // The list is cleared before adding, so repeated maintenance calls leave
                    // exactly the five lens presets instead of accumulating duplicates.
                    lens.ClearNamedValues();
                    lens.AddNamedValue("Fish Eye (12mm)", 12.0);
                    lens.AddNamedValue("Wide Angle (24mm)", 24.0);
                    lens.AddNamedValue("Wide Angle (35mm)", 35.0);
                    lens.AddNamedValue("Standard (50mm)", 50.0);
                    lens.AddNamedValue("Telephoto (85mm)", 85.0);
                }
            }

            // Update the pre-populated Projection input parameter values and their names.
            var projectionIndex = Params.IndexOfInputParam("Projection");
            if (projectionIndex >= 0)
            {
                if (Params.Input[projectionIndex] is Param_Integer projection
                    && projection is not null)
                {
                    projection.ClearNamedValues();
                    // Each preset value is the enum's integer, so choosing a preset yields the
                    // value that GetInstance validates with Enum.IsDefined.
                    projection.AddNamedValue("Parallel", (int)ProjectionType.Parallel);
                    projection.AddNamedValue("Reflected", (int)ProjectionType.Reflected);
                    projection.AddNamedValue("Perspective", (int)ProjectionType.Perspective);
                    projection.AddNamedValue("Parallel and Reflected", (int)ProjectionType.ParallelAndReflected);
                }
            }

            var attributesIndex = Params.IndexOfInputParam("Attributes");
            if (attributesIndex >= 0)
            {
                if (Params.Input[attributesIndex] is Param_Integer attributes
                    && attributes is not null)
                {
                    attributes.ClearNamedValues();
                    // Maps the three attribute-source modes that drive CreateAttributesForObject
                    // and CreateMake2DAttributes onto named integer choices.
                    attributes.AddNamedValue("By Output Layers", (int)ClippingDrawingSettings.AttributeSource.Output);
                    attributes.AddNamedValue("By Source Layers", (int)ClippingDrawingSettings.AttributeSource.Source);
                    attributes.AddNamedValue("By Input Objects", (int)ClippingDrawingSettings.AttributeSource.Object);
                }
            }

        }

        /// <summary>
        /// Empties the layer cache after the solve, so the next solve creates fresh layer objects
        /// instead of reusing ones from an earlier run.
        /// </summary>
        protected override void AfterSolveInstance()
        {
            Layers.Clear();
            base.AfterSolveInstance();
        }

        /// <summary>
        /// Gives the full path of a valid root layer. A null or invalid layer yields "Clipping
        /// Drawings", so every output path has a root even without a Layer input.
        /// </summary>
        private static string GetRootLayerName(ModelLayer rootLayer)
        {
            if (rootLayer is not null
                && rootLayer.IsValid)
                return rootLayer.Path.ToString();

            return "Clipping Drawings";
        }

        /// <summary>
        /// Gives the one cached layer for a path, creating a ModelLayer.Attributes with only its
        /// Path set on first request. An empty or null name gives null, and callers then pass a
        /// null layer into attributes.
        /// </summary>
        private ModelLayer GetOrCreateLayer(string layerName)
        {
            if (string.IsNullOrEmpty(layerName))
                return null;

            // The lookup and the insert happen under one lock, so two threads asking for the same
            // new path cannot create two different layer objects.
            lock (Layers)
            {
                if (!Layers.TryGetValue(layerName, out var layer))
                    Layers[layerName] = layer = new ModelLayer.Attributes { Path = layerName };

                return layer;
            }
        }

        /// <summary>
        /// Places a label beside the drawing on the clipping plane, as a text dot or a text block,
        /// and stores it in drawing.Label. Nothing is made when the style is None, there is no
        /// block name, or no clipping plane. Because the position comes from the bounding box of
        /// all collected objects, this must run after the section, background and annotation
        /// passes.
        /// </summary>
        private void ComputeLabel(Instance drawing)
        {
            if (drawing.Settings.LabelStyle.HasValue
                && drawing.Settings.LabelStyle == SectionLabelStyle.None)
                return;

            if (string.IsNullOrEmpty(drawing.BlockName))
                return;

            // Reading Value here relies on the Instance constructor having given LabelStyle a
            // default of TextDot, so it is never null.
            var labelStyle = drawing.Settings.LabelStyle.Value;

            var clipPlane = drawing.ClipPlane;
            if (clipPlane is null)
                return;

            // The box of all collected drawing objects is grown by 1% of its diagonal before the
            // plane is extended through it. For example, a diagonal of 200 adds 2 units on every
            // side.
            var clipPlaneBox = drawing.GetBoundingBox();
            clipPlaneBox.Inflate(0.01 * clipPlaneBox.Diagonal.Length);

            var closestPoint = clipPlane.Value.Plane.ClosestPoint(clipPlaneBox.Center);
            // ExtendThroughBox gives the plane's parameter range across the box. Only the v range
            // is used, to set how far along the plane's Y axis the label moves; if the plane does
            // not pass through the box, no label is made.
            if (!clipPlane.Value.Plane.ExtendThroughBox(clipPlaneBox, out _, out var vDomain))
                return;


            // Starting at the box centre projected onto the plane, the origin moves along the
            // unitized Y axis by 0.6 of the v range. For example, a v range of length 10 moves it
            // 6 units.
            var origin = closestPoint;
            var direction = clipPlane.Value.Plane.YAxis;
            direction.Unitize();
            direction *= vDomain.Length * 0.6;
            origin.Transform(Transform.Translation(direction));

            // The clipping plane is recast so the label uses its orientation, and only its origin
            // is replaced by the shifted point.
            var plane = Plane.Unset;
            drawing.ClipPlane.CastTo(out plane);
            if (plane == Plane.Unset
                || !plane.IsValid)
                return;

            plane.Origin = origin;

            string rootLayerName = GetRootLayerName(drawing.RootLayer);
            // User text key for the label: the block name, with a fixed fallback when none is set.
            string userTextKey = string.IsNullOrEmpty(drawing.BlockName) ? "Unnamed Clipping Plane" : drawing.BlockName;

            // The label layer path is the root path plus "::Label", for example "Clipping
            // Drawings::Label".
            var labelLayer = GetOrCreateLayer($"{rootLayerName}::Label");

            var labelAttributes = new ModelObject.Attributes();
            // In Source mode the label goes on the root layer itself; in the other modes it goes
            // on the Label sublayer.
            if (drawing.Settings.AttributesSource.Value == ClippingDrawingSettings.AttributeSource.Source)
                labelAttributes.Layer = GetOrCreateLayer(GetRootLayerName(drawing.RootLayer));
            else
                labelAttributes.Layer = labelLayer;

            // The stamp pairs the drawing key with the label layer's name, so the label can be
            // picked out by its user text in the same way as the other outputs.
            labelAttributes.UserText = labelAttributes.UserText.MergeRange([new KeyValuePair<string, string>(userTextKey, (string)labelLayer.Name)]);

            switch (labelStyle)
            {
                case SectionLabelStyle.TextDot:
                {

                    // The dot shows the block name at the shifted origin.
                    labelAttributes.Geometry = new GH_TextDot(new TextDot(drawing.BlockName, plane.Origin));
                    drawing.Label = labelAttributes.ToModelData() as ModelObject;
                    break;
                }
                case SectionLabelStyle.TextBlock:
                {
                    // The text entity's plane carries the shifted origin and the clipping plane's
                    // axes, and it uses the clipping plane's annotation style as its base style.
                    var textEntity = new TextEntity() { Plane = plane };

                    // Overrides centre the text horizontally and top-align it on that plane,
                    // leaving the clipping plane's style otherwise unchanged.
                    var textType = new GH_TextEntity(textEntity, clipPlane.AnnotationStyle)
                    {
                        PlainText = string.IsNullOrEmpty(drawing.BlockName) ? rootLayerName : drawing.BlockName,
                        Overrides = new ModelAnnotationStyle.Attributes()
                        {
                            TextSettings = new AnnotationTextSettings.Attributes()
                            {
                                TextHorizontalAlignment = TextHorizontalAlignment.Center,
                                TextVerticalAlignment = TextVerticalAlignment.Top,
                            }
                        }
                    };

                    labelAttributes.Geometry = new GH_TextEntity(textType);
                    drawing.Label = labelAttributes.ToModelData() as ModelObject;
                    break;
                }
                default:
                {
                    // Any style other than TextDot or TextBlock leaves no label and warns.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Unsupported label style.");
                    break;
                }
            }
        }


        /// <summary>
        /// Annotations and text dots are left out of the section and hidden-line passes; only
        /// ComputeAnnotationsPass emits them.
        /// </summary>
        private static bool IsAnnotationGeometry(IGH_GeometricGoo goo) =>
            goo is GH_AnnotationBase || goo is GH_TextDot;

        // Routes an annotation goo into its output bucket and layer leaf. Returns null for types
        // this component does not handle.
        private static List<ModelObject> AnnotationBucket(IGH_GeometricGoo goo, Instance drawing, out string leaf)
        {
            // Each category is dropped only when its setting is explicitly false. The Instance
            // constructor defaults all of them to true, so in practice HasValue is always set.
            leaf = null;
            var settings = drawing.Settings;

            if (goo is GH_TextDot dot)
            {
                if (settings.Dots.HasValue && !settings.Dots.Value)
                    return null;
                if (dot.Value == null)
                    return null;
                leaf = DotsLayerName;
                return drawing.Dots;
            }

            if (goo is GH_AnnotationBase geo
                && geo.Value != null)
            {
                // Unknown annotations are dropped, Text and Leader have their own lists, and every
                // other annotation type falls through to the Dimensions list.
                switch (geo.Value.AnnotationType)
                {
                    case AnnotationType.Unknown:
                        return null;
                    case AnnotationType.Text:
                        if (settings.Text.HasValue && !settings.Text.Value)
                            return null;
                        leaf = TextLayerName;
                        return drawing.Texts;
                    case AnnotationType.Leader:
                        if (settings.Leaders.HasValue && !settings.Leaders.Value)
                            return null;
                        leaf = LeadersLayerName;
                        return drawing.Leaders;
                    default:
                        if (settings.Dimensions.HasValue && !settings.Dimensions.Value)
                            return null;
                        leaf = DimensionsLayerName;
                        return drawing.Dimensions;
                }
            }

            return null;
        }

        // Resolves the text fields in an annotation's rich text against its source object,
        // the outermost parent and the innermost parent instance.
        private static void ResolveTextFields(IGH_GeometricGoo goo, ModelObject source, ModelObject[] parents)
        {
            // Only annotation goo can hold text fields; dots and other goo return unchanged.
            if (goo is not GH_AnnotationBase geo)
                return;
            var text = geo.Value?.RichText;
            // A cheap check for the field marker "%<" avoids document lookups for plain text.
            if (string.IsNullOrEmpty(text)
                || text.IndexOf("%<", StringComparison.Ordinal) < 0)
                return;

            var doc = RhinoDoc.ActiveDoc;
            if (doc is null)
                return;
            // Objects are looked up by id: the source object as the field context, parents[0] as
            // the outermost parent, and the last entry as the innermost block instance. Fields are
            // resolved only if the source or that instance is found in the active document.
            var context = FindRhinoObject(doc, source);
            var parent = parents is not null && parents.Length > 0
                ? FindRhinoObject(doc, parents[0]) : null;
            var inst = parents is not null && parents.Length > 0
                ? FindRhinoObject(doc, parents[parents.Length - 1]) as InstanceObject : null;
            if (context is null && inst is null)
                return;
            // The rich text is replaced only when formatting succeeds and gives non-empty text;
            // otherwise the original field text stays.
            if (!TextFields.TryFormat(text, doc, context, parent, inst, out var formatted)
                || string.IsNullOrEmpty(formatted))
                return;

            // Reparent onto the annotation's effective style so unoverridden values resolve
            // against this instance's style rather than the source document's.
            geo.Value.SetRichText(formatted, geo.Style?.ToDimensionStyle(null) ?? geo.Value.ParentDimensionStyle);
        }

        /// <summary>
        /// Tests whether the goo's bounding box, projected onto the surface's plane, overlaps the
        /// surface's u and v extents. It returns false for an invalid box or a corner that cannot
        /// be projected.
        /// </summary>
        private static bool WithinView(IGH_GeometricGoo goo, ClippingPlaneSurface surface)
        {
            var box = goo.GetBoundingBox(Transform.Identity);
            if (!box.IsValid)
                return false;

            var plane = surface.Plane;
            var uExtents = surface.GetExtents(0);
            var vExtents = surface.GetExtents(1);

            double minU = double.MaxValue, maxU = double.MinValue, minV = double.MaxValue, maxV = double.MinValue;
            // Each of the 8 box corners is converted to plane parameters, and the overlap test
            // compares their u and v ranges with the extents. For example, extents u [-5, 5] and
            // corners spanning u [4, 8] overlap, because 8 ≥ -5 and 4 ≤ 5.
            foreach (var corner in box.GetCorners())
            {
                if (!plane.ClosestParameter(corner, out double u, out double v))
                    return false;
                if (u < minU) minU = u;
                if (u > maxU) maxU = u;
                if (v < minV) minV = v;
                if (v > maxV) maxV = v;
            }
            return maxU >= uExtents.Min && minU <= uExtents.Max
                   && maxV >= vExtents.Min && minV <= vExtents.Max;
        }

        // Finds the RhinoObject a ModelObject came from so a text field can resolve against its
        // context, or null for a modeless object or one that is not in the document.
        private static RhinoObject FindRhinoObject(RhinoDoc doc, ModelObject obj)
        {
            // A null object, missing id or Guid.Empty gives null without searching the document
            // table.
            var id = obj?.Id;
            return id.HasValue && id.Value != Guid.Empty ? doc.Objects.FindId(id.Value) : null;
        }

        /// <summary>
        /// Integer values of the Projection input. GetInstance rejects any integer not defined
        /// here, so adding a member also needs a matching preset in VariableParameterMaintenance.
        /// </summary>
        public enum ProjectionType
        {
            Parallel = 0,
            Reflected = 1,
            Perspective = 2,
            ParallelAndReflected = 3,
        }

        /// <summary>
        /// Runs the annotation passes for the chosen projection; Perspective produces no
        /// annotations. In ParallelAndReflected the reflected pass excludes annotations lying on
        /// the plane, because the parallel pass already keeps those, so each annotation is emitted
        /// once.
        /// </summary>
        private void ComputeAnnotations(Instance drawing, CancellationToken token)
        {
            if (drawing.Settings.Annotations.HasValue
                && !drawing.Settings.Annotations.Value)
                return;

            switch (drawing.ProjectionType)
            {
                case ProjectionType.Perspective:
                    return;
                case ProjectionType.Reflected:
                {
                    ComputeAnnotationsPass(drawing, reflected: true, excludeOnPlane: false, token);
                    break;
                }
                case ProjectionType.ParallelAndReflected:
                {
                    ComputeAnnotationsPass(drawing, reflected: false, excludeOnPlane: false, token);
                    ComputeAnnotationsPass(drawing, reflected: true, excludeOnPlane: true, token);
                    break;
                }
                default:
                {
                    ComputeAnnotationsPass(drawing, reflected: false, excludeOnPlane: false, token);
                    break;
                }
            }
        }

        /// <summary>
        /// Collects the annotations and dots that lie on or behind the clipping plane (within the
        /// plane depth, if one is set), flattens them onto the plane, resolves their text fields,
        /// and adds them to their output lists with drawing attributes. Block instances and groups
        /// are walked recursively. When reflected, the plane is flipped, so "behind" means the
        /// other side.
        /// </summary>
        private void ComputeAnnotationsPass(Instance drawing, bool reflected, bool excludeOnPlane, CancellationToken token)
        {
            var surface = drawing.ClipPlane?.Value;
            if (surface is null
                || !surface.IsValid)
                return;

            var plane = Plane.Unset;
            drawing.ClipPlane.CastTo(out plane);
            if (plane == Plane.Unset
                || !plane.IsValid)
                return;

            if (reflected)
                FlipPlane(ref plane);

            double tolerance = GH_Component.DocumentTolerance();
            double angleTolerance = GH_Component.DocumentAngleTolerance();

            // For example, "Clipping Drawings" + "::Annotations::" + "Reflected::", to which the
            // leaf such as "Text" or "Dots" is appended later.
            string root = GetRootLayerName(drawing.RootLayer) + DefaultAnnotationLayerName + (reflected ? ReflectedPassLayerName : ParallelPassLayerName);
            string userTextKey = drawing.Sectioner.Name.IsDefaultOrEmpty ? "Unnamed Clipping Plane" : drawing.Sectioner.Name.ToString();

            void Collect(ModelObject obj, Transform xform, ModelObject[] parents)
            {
                // Cancellation is checked on every object, including each block member reached by
                // recursion.
                if (token.IsCancellationRequested)
                    return;

                var geo = obj?.Geometry;
                if (geo is null)
                    return;

                if (geo is GH_InstanceReference repeat)
                {
                    var definition = repeat.InstanceDefinition;
                    if (definition?.Objects is not null)
                    {
                        // The outer transform is applied after the member's own instance
                        // transform, so nested blocks compose from the inside out. The chain of
                        // parents gains this instance for text-field and by-parent resolution.
                        var combined = xform * repeat.ModelTransform;
                        var descended = Descend(parents, obj);
                        foreach (var child in definition.Objects)
                            Collect(child, combined, descended);
                    }
                    return;
                }

                // Group members keep the current transform and chain of parents; only block
                // instances add a level.
                if (geo is GH_GeometryGroup group)
                {
                    foreach (var member in group.Objects)
                        Collect(Grasshopper.Rhinoceros.Model.ModelObject.Cast(member), xform, parents);
                    return;
                }

                // Only annotations and dots have an output bucket.
                var bucket = AnnotationBucket(geo, drawing, out var leaf);
                if (bucket is null)
                    return;

                // Transforming and flattening happen on a duplicate, so the input object's
                // geometry is not altered. A failed transform (null result) drops the item.
                var xformed = geo.DuplicateGeometry();
                if (xformed is null)
                    return;
                if (xform != Transform.Identity
                    && (xformed = xformed.Transform(xform)) is null)
                    return;

                // Dots use the point itself; the rest use their alignment plane,
                // which must face the clipping plane to be drawable.
                Point3d samplePoint;
                if (xformed is GH_TextDot dot)
                    samplePoint = dot.Value.Point;
                else
                {
                    var annotation = (GH_AnnotationBase)xformed;
                    var alignment = annotation.Value.Plane;
                    // IsParallelTo returns 0 when the axes are neither parallel nor antiparallel,
                    // so annotations facing either way along the plane normal are kept and those
                    // at an angle are dropped.
                    if (alignment.ZAxis.IsParallelTo(plane.ZAxis, angleTolerance) == 0)
                        return;
                    samplePoint = alignment.Origin;
                }

                // Plane-corrected depth: positive is in front of the clipping plane.
                var depth = plane.DistanceTo(samplePoint);
                // A positive depth is in front of the plane and is rejected. With tolerance 0.01,
                // an annotation at depth 0.005 passes the parallel pass (0.005 ≤ 0.01). In the
                // reflected pass, whose flipped plane gives depth -0.005, it is rejected under
                // excludeOnPlane because -0.005 > -0.01.
                if (depth > (excludeOnPlane ? -tolerance : tolerance))
                    return;
                // With plane depth on, anything farther behind than the depth limit is dropped.
                // For example, with depth 100 and tolerance 0.01, an annotation at -100.5 is
                // rejected.
                if (surface.PlaneDepthEnabled && depth < -surface.PlaneDepth - tolerance)
                    return;

                // Flatten onto the clipping plane so overdraw aligns with the baked sections and curves.
                if (xformed.Transform(Transform.Translation(-plane.ZAxis * depth)) is null)
                    return;

                // Resolve text fields against the source object and its parents.
                ResolveTextFields(xformed, obj, parents);

                // The output layer is the pass root plus the bucket's leaf, and attributes come
                // from the chosen attribute source with the full chain of parents.
                var layer = GetOrCreateLayer(root + leaf);
                var attributes = CreateAttributesForObject(obj, drawing.Sectioner, drawing.Settings.AttributesSource.Value, userTextKey, layer, parents);
                attributes.Geometry = xformed;

                bucket.Add(attributes);
            }

            // Top-level objects start with the identity transform and no parents.
            foreach (var obj in drawing.Objects)
                Collect(obj, Transform.Identity, null);
        }

        /// <summary>
        /// Pads a box that is flat in some direction, so a plane surface built through it has a
        /// usable size. Each side no longer than the padding is widened by the padding at both
        /// ends. Boxes that are invalid, or whose shortest side is above RhinoMath.SqrtEpsilon, are
        /// left alone.
        /// </summary>
        private static void InflateFlatBox(ref BoundingBox box)
        {
            if (!box.IsValid)
                return;

            var box_inflation = box.Diagonal;
            var boxMinimumSideLength = box_inflation.MinimumCoordinate;
            if (boxMinimumSideLength <= RhinoMath.SqrtEpsilon)
            {
                // Keep sections nonzero when an object is not a solid.
                var boxMaximumSideLength = box_inflation.MaximumCoordinate;
                // The padding is 10% of the longest side, or 0.1 when that is also tiny. For
                // example, a 10 × 4 × 0 box gets a padding of 1: X (10) and Y (4) stay, and Z
                // grows from [0, 0] to [-1, 1].
                boxMinimumSideLength = 0.1 * boxMaximumSideLength;
                if (boxMinimumSideLength <= RhinoMath.SqrtEpsilon)
                {
                    boxMinimumSideLength = 0.1;
                }
                if (box_inflation.X <= boxMinimumSideLength)
                {
                    var min = box.Min;
                    min.X -= boxMinimumSideLength;
                    box.Min = min;
                    var max = box.Max;
                    max.X += boxMinimumSideLength;
                    box.Max = max;
                }
                if (box_inflation.Y <= boxMinimumSideLength)
                {
                    var min = box.Min;
                    min.Y -= boxMinimumSideLength;
                    box.Min = min;
                    var max = box.Max;
                    max.Y += boxMinimumSideLength;
                    box.Max = max;
                }
                if (box_inflation.Z <= boxMinimumSideLength)
                {
                    var min = box.Min;
                    min.Z -= boxMinimumSideLength;
                    box.Min = min;
                    var max = box.Max;
                    max.Z += boxMinimumSideLength;
                    box.Max = max;
                }
            }
        }

        // Reverses the view-plane normal, so the near cutaway keeps its front and sections
        // read from the opposite side.
        private static void FlipPlane(ref Plane plane)
        {
            // The reversed normal goes through the Plane constructor, which derives new X and Y
            // axes from the normal, so the flipped plane's in-plane axes are not simply the
            // originals.
            var zAxis = plane.ZAxis;
            zAxis.Reverse();
            plane = new Plane(plane.Origin, zAxis);
        }

        /// <summary>
        /// Builds a viewport matching the clipping plane's rectangle, as a camera looking down the
        /// plane's negative normal. It returns null if the clipping surface is invalid or the plane
        /// cannot be extracted. Reflected views and every non-Perspective projection get a parallel
        /// camera; only Perspective without reflection gets a perspective one.
        /// </summary>
        private static ModelView ViewFromClippingPlane(ModelObject sectioner, GH_ClippingPlane clipPlane, ProjectionType projection, double? lensLength, bool reflected)
        {
            if (clipPlane.Value is null
                || !clipPlane.Value.IsValid)
                return null;

            // The extents are the clipping surface's u and v intervals; they set the frustum width
            // and height and the screen port size.
            var clip = (PlaneSurface)clipPlane.Value;
            var clipU = clip.GetExtents(0);
            var clipV = clip.GetExtents(1);
            var plane = Plane.Unset;
            if (!clipPlane.CastTo(out plane))
                return null;

            // The rectangle is built before any flip, and its bounding box diagonal sets the
            // camera depth in both branches.
            var clipRectangle = new Rectangle3d(plane, clipU, clipV);

            var info = new ViewportInfo();
            if (reflected)
                FlipPlane(ref plane);
            if (reflected || projection != ProjectionType.Perspective)
            {
                // The parallel camera sits at the plane origin, with its target half the
                // rectangle's diagonal behind, and its frustum matches the rectangle, from a near
                // distance of 0.001 out to the full diagonal.
                info.ChangeToParallelProjection(true);
                info.SetCameraLocation(plane.Origin);
                info.SetCameraDirection(-plane.ZAxis);
                info.SetCameraUp(plane.YAxis);
                info.TargetPoint = plane.Origin - plane.ZAxis * (clipRectangle.BoundingBox.Diagonal.Length * 0.5);
                info.SetFrustum(-0.5 * clipU.Length, 0.5 * clipU.Length, -0.5 * clipV.Length, 0.5 * clipV.Length, 0.001, clipRectangle.BoundingBox.Diagonal.Length);
                // The screen port is the extents truncated to whole units. For example, extents of
                // 10.7 by 4.2 give a 10 by 4 port.
                info.SetScreenPort(0, (int)clipU.Length, (int)clipV.Length, 0, 0, 1);
            }
            else
            {
                // The absolute value is used, and a missing value becomes 50.
                double focalLength = Math.Abs(lensLength ?? 50.0);
                // Field of view from the lens length over a 24 by 36 frame. For example, at 50 mm
                // the vertical angle is 2*atan(0.24), about 0.471 rad, and the horizontal angle is
                // 2*atan(0.36).
                double verticalFOV = 2 * Math.Atan(24 / (2 * focalLength));
                double horizontalFOV = 2 * Math.Atan(36 / (2 * focalLength));

                // The camera distance that fits each extent inside its field of view; the larger
                // one is used, so both fit. At 50 mm with a v extent of 20 and a u extent of 30,
                // nr = 10 / 0.24 ≈ 41.67 and p = 15 / 0.36 ≈ 41.67.
                double nr = clipV.Length / 2.0 / Math.Tan(verticalFOV / 2.0);
                double p = clipU.Length / 2.0 / Math.Tan(horizontalFOV / 2.0);

                double r = Math.Max(nr, p);

                info.IsPerspectiveProjection = true;
                // The camera is r units in front of the plane, looking back at the plane origin.
                info.SetCameraLocation(plane.Origin + plane.ZAxis * r);
                info.SetCameraDirection(-plane.ZAxis);
                info.SetCameraUp(plane.YAxis);
                info.FrustumAspect = clipU.Length / clipV.Length;
                info.Camera35mmLensLength = focalLength;
                info.TargetPoint = plane.Origin;

                double left = -clipU.Length / 2.0;
                double right = clipU.Length / 2.0;
                double bottom = -clipV.Length / 2.0;
                double top = clipV.Length / 2.0;
                // The near clip distance equals the camera distance, so the frustum starts at the
                // clipping plane and reaches one rectangle diagonal beyond it.
                double nearDist = r;
                double farDist = r + clipRectangle.BoundingBox.Diagonal.Length;

                info.SetFrustum(left, right, bottom, top, nearDist, farDist);
                info.SetScreenPort(0, (int)clipU.Length, (int)clipV.Length, 0, 0, 1);
            }
            // The view is named after the sectioner's path, or "Clipping Plane" when the path is
            // empty.
            return new ModelView(info, !sectioner.Path.IsDefaultOrEmpty ? sectioner.Path.ToString() : "Clipping Plane");
        }

        /// <summary>
        /// Resets the stored view and runs one or two hidden-line passes, following the same
        /// projection rules as ComputeAnnotations. Perspective takes the default branch, which is a
        /// single non-reflected pass that uses the perspective camera.
        /// </summary>
        private void ComputeMake2DDrawing(ModelObject[] objs, ModelObject sectioner, Instance drawing, CancellationToken token)
        {
            drawing.View = new ViewportInfo();

            switch (drawing.ProjectionType)
            {
                case ProjectionType.Reflected:
                {
                    ComputeMake2DPass(objs, sectioner, drawing, reflected: true, token);
                    break;
                }
                case ProjectionType.ParallelAndReflected:
                {
                    ComputeMake2DPass(objs, sectioner, drawing, reflected: false, token);
                    ComputeMake2DPass(objs, sectioner, drawing, reflected: true, token);
                    break;
                }
                default:
                {
                    ComputeMake2DPass(objs, sectioner, drawing, reflected: false, token);
                    break;
                }
            }
        }

        /// <summary>
        /// Runs one hidden-line computation of the objects against the clipping plane and sorts the
        /// resulting segments into visible, not-sectioned, tangent, hidden, silhouette and
        /// reflected lists. Nothing happens if the background setting is false, there are no
        /// objects, or there is no sectioner. Tangent and silhouette output is switched off in the
        /// reflected pass; hidden curves follow the setting in both passes.
        /// </summary>
        private void ComputeMake2DPass(ModelObject[] objs, ModelObject sectioner, Instance drawing, bool reflected, CancellationToken token)
        {
            if (drawing.Settings.Background.HasValue && drawing.Settings.Background == false || objs.Length == 0 || sectioner is null)
                return;
            bool includeTangents = !reflected && (!drawing.Settings.Tangents.HasValue || drawing.Settings.Tangents != false);
            bool includeHiddenCurves = !drawing.Settings.Hidden.HasValue || drawing.Settings.Hidden != false;
            bool includeSilhouette = !reflected && (!drawing.Settings.Silhouette.HasValue || drawing.Settings.Silhouette != false);

            double tol = GH_Component.DocumentTolerance();
            var clipPlaneSurface = drawing.ClipPlane;
            var clipPlaneSrf = clipPlaneSurface.Value;
            var plane = Plane.Unset;
            drawing.ClipPlane.CastTo(out plane);
            if (plane == Plane.Unset
                || !plane.IsValid)
                return;
            // Tangent edges and seams are computed whenever the pass is reflected or tangents or
            // silhouettes are wanted. Tangent segments still reach an output only when
            // includeTangents is true.
            var hld = new HiddenLineDrawingParameters()
            {
                AbsoluteTolerance = tol,
                IncludeTangentEdges = reflected || includeTangents || includeSilhouette,
                IncludeTangentSeams = reflected || includeTangents || includeSilhouette,
                IncludeHiddenCurves = includeHiddenCurves,
                OccludingSectionOption = true,
                Flatten = true
            };

            // The view comes from ViewFromClippingPlane, which flips the plane itself for the
            // reflected pass, and is checked for validity before use.
            var viewInfo = ViewFromClippingPlane(sectioner, clipPlaneSurface, drawing.ProjectionType, drawing.LensLength, reflected).ToViewportInfo();

            if (viewInfo is null
                || !viewInfo.IsValid)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Failed to create view from clipping plane.");
                return;
            }

            // The pass's own plane copy is flipped only after the view has been built. The
            // clipping plane and the placement transform below then use the flipped plane.
            if (reflected)
                FlipPlane(ref plane);

            hld.SetViewport(viewInfo);

            // The parallel pass always records its view. A reflected pass records its view only in
            // Reflected mode, so in ParallelAndReflected the stored view stays the parallel one.
            if (!reflected || drawing.ProjectionType == ProjectionType.Reflected)
                drawing.View = viewInfo;

            hld.AddClippingPlane(plane);
            // With plane depth on, a second clipping plane is placed PlaneDepth units behind along
            // the normal and flipped to face the first, so only a slab of that thickness is drawn.
            if (clipPlaneSrf.PlaneDepthEnabled)
            {
                var clipPlane2 = plane.Clone();
                clipPlane2.Translate(-plane.Normal * clipPlaneSrf.PlaneDepth);
                clipPlane2.Flip();
                hld.AddClippingPlane(clipPlane2);
            }

            // Both maps are filled by AddMake2DGeometry and keyed by model-object identity: one
            // gives the index of the top-level object a piece belongs to, the other its chain of
            // block parents.
            var ownerIndexBySourceTag = new Dictionary<object, int>(ReferenceEqualityComparer.Instance);
            var parentsBySourceTag = new Dictionary<object, ModelObject[]>(ReferenceEqualityComparer.Instance);
            int added = 0;
            // The running count of geometry accepted for the hidden-line computation; a count of
            // zero skips the computation entirely.
            for (int i = 0; i < objs.Length; i++)
                added += AddMake2DGeometry(hld, objs[i], i, Transform.Identity, ownerIndexBySourceTag, parentsBySourceTag);

            if (added > 0)
            {
                // The hidden-line solver is asked to use multiple threads only when the component
                // itself is not running tasks, and it honours the cancellation token.
                var hiddenLines = HiddenLineDrawing.Compute(hld, !UseTasks, null, token);

                // A null result after cancellation is silent; any other null result reports an
                // error.
                if (hiddenLines is null)
                {
                    if (!token.IsCancellationRequested)
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Hidden line drawing failed to compute.");
                    return;
                }

                // The flattened curves are placed onto the (possibly flipped) clipping plane by
                // mapping world XY onto that plane.
                var xform = Transform.PlaneToPlane(Plane.WorldXY, plane);

                // Layers for this pass.
                var rootLayer = GetRootLayerName(drawing.RootLayer) + DefaultProjectionLayerName + (reflected ? ReflectedPassLayerName : ParallelPassLayerName);

                // The drawing key for stamps is the sectioner's name, with a fixed fallback when
                // the name is empty.
                string userTextKey = string.IsNullOrEmpty((string)sectioner.Name) ? "Unnamed Clipping Plane" : sectioner.Name.ToString();

                // Layers are created only for outputs this pass can fill: a reflected pass needs
                // only Visible and Hidden, while a parallel pass adds Not Sectioned, tangent and
                // silhouette layers according to the flags.
                ModelLayer visibleLayer = null;
                ModelLayer nonSectionLayer = null;
                ModelLayer tangentVisibleLayer = null;
                ModelLayer hiddenLayer = null;
                ModelLayer hiddenTangentLayer = null;
                ModelLayer silhouetteLayer = null;
                if (reflected)
                {
                    visibleLayer = GetOrCreateLayer($"{rootLayer}Visible");
                    if (includeHiddenCurves)
                        hiddenLayer = GetOrCreateLayer($"{rootLayer}Hidden");
                }
                else
                {
                    visibleLayer = GetOrCreateLayer($"{rootLayer}Visible");
                    nonSectionLayer = GetOrCreateLayer($"{rootLayer}Visible Not Sectioned");
                    if (includeTangents)
                        tangentVisibleLayer = GetOrCreateLayer($"{rootLayer}Visible Tangents");
                    if (includeHiddenCurves)
                        hiddenLayer = GetOrCreateLayer($"{rootLayer}Hidden");
                    if (includeHiddenCurves && includeTangents)
                        hiddenTangentLayer = GetOrCreateLayer($"{rootLayer}Hidden Tangents");
                    if (includeSilhouette)
                        silhouetteLayer = GetOrCreateLayer($"{rootLayer}Silhouette");
                }

                // Per-pass cache of source attributes by tag, so each source object's attributes
                // are built once and cloned for every segment.
                var attributesCache = new Dictionary<object, ModelObject.Attributes>();

                // Objects cut by the clipping plane; visible curves of other objects go to
                // Visible Not Sectioned.
                var cutObjects = drawing.CutObjectsSet;

                // Silhouettes can join across objects in unified mode, so they accumulate per
                // bucket instead of per segment.
                var unifySilhouettes = drawing.Settings.AttributesSource != ClippingDrawingSettings.AttributeSource.Source;
                // Silhouette buckets exist only when silhouettes are wanted; the dictionary maps a
                // bucket key to its index in the list.
                var silhouettes = includeSilhouette
                    ? new List<(HiddenLineDrawingObject Source, List<Curve> Curves)>()
                    : null;
                var silhouetteBucketIndex = includeSilhouette
                    ? new Dictionary<object, int>(ReferenceEqualityComparer.Instance)
                    : null;

                // Dashed style for the hidden buckets, kept off the cache so visible curves
                // (filled from the same cache) are unaffected.
                var hiddenAttrs = new ObjectDrafting.Attributes
                {
                    Linetype = (ObjectDraftingLinetype.Value)ModelLinetype.Hidden,
                    Color = new ObjectDraftingColor.Value(ObjectPlotColorSource.PlotColorFromObject, HiddenGrey),
                };
                // The display colour partner of hiddenAttrs; it sets the grey as a from-object
                // display colour.
                var hiddenDisplayAttrs = new ObjectDisplay.Attributes
                {
                    Color = new ObjectDisplayColor.Value(ObjectColorSource.ColorFromObject, HiddenGrey),
                };

                // Bucket each segment by its visibility and whether it is a tangent.
                foreach (var seg in hiddenLines.Segments)
                {
                    // Segments with no valid index or unset visibility are skipped, as are those
                    // whose parent curve is of type SCIEdge or SSIEdge.
                    if (seg.Index < 0 || seg.SegmentVisibility == HiddenLineDrawingSegment.Visibility.Unset)
                        continue;
                    if (seg.ParentCurve.SilhouetteType == SilhouetteType.SCIEdge
                        || seg.ParentCurve.SilhouetteType == SilhouetteType.SSIEdge)
                        continue;

                    // The hidden-line object for the segment; its Tag is the model object passed
                    // to AddGeometry, which is used for attributes and ownership.
                    var tag = seg.ParentCurve.SourceObject;
                    var geo = seg.CurveGeometry.DuplicateCurve();
                    // Segments whose parent curve is of type Tangent are routed to the tangent
                    // buckets.
                    bool tangent = seg.ParentCurve.SilhouetteType == SilhouetteType.Tangent;
                    var gooGeo = GH_Convert.ToGeometricGoo(geo);
                    if (gooGeo is null
                        || !gooGeo.IsValid)
                        continue;
                    // Each segment's goo is moved from the flat XY result onto the clipping plane
                    // before it is stored.
                    gooGeo.Transform(xform);
                    switch (seg.SegmentVisibility)
                    {
                        case HiddenLineDrawingSegment.Visibility.Visible:
                        {
                            // Visible tangent segments go to their own list when tangents are on,
                            // and are otherwise dropped rather than falling back to the Visible
                            // list.
                            if (tangent)
                            {
                                if (includeTangents)
                                {
                                    var tangentVisible = CreateMake2DAttributes(tag, sectioner, drawing.Settings.AttributesSource.Value, userTextKey, tangentVisibleLayer, attributesCache, parentsBySourceTag);
                                    tangentVisible.Geometry = gooGeo;
                                    drawing.TangentVisibleLines.Add(tangentVisible);
                                }
                            }
                            else if (reflected)
                            {
                                var visible = CreateMake2DAttributes(tag, sectioner, drawing.Settings.AttributesSource.Value, userTextKey, visibleLayer, attributesCache, parentsBySourceTag);
                                visible.Geometry = gooGeo;
                                drawing.ReflectedVisibleLines.Add(visible);
                            }
                            else
                            {
                                // Split visible against the cutaway: tagged-from-a-cut-object goes
                                // to Visible, the rest to Visible Not Sectioned.
                                var owner = ResolveMake2DOwner(objs, ownerIndexBySourceTag, tag?.Tag);
                                // A segment with no known owner counts as cut. For a block member,
                                // the owner is the top-level block, which is in the cut set if any
                                // of its members was cut by the section pass.
                                bool isCut = owner is null || cutObjects.Contains(owner);

                                var att = CreateMake2DAttributes(tag, sectioner, drawing.Settings.AttributesSource.Value, userTextKey, isCut ? visibleLayer : nonSectionLayer, attributesCache, parentsBySourceTag);
                                att.Geometry = gooGeo;

                                if (isCut)
                                    drawing.VisibleLines.Add(att);
                                else
                                    drawing.VisibleNotCutLines.Add(att);
                            }

                            // Collect the scene silhouette segments for joining.
                            if (silhouettes is not null && seg.IsSceneSilhouette)
                            {
                                // A second duplicate of the segment is moved onto the plane
                                // separately, so the silhouette join works on its own curves.
                                var sil = seg.CurveGeometry.DuplicateCurve();
                                sil.Transform(xform);

                                // The bucket key is the shared sentinel in unified mode, otherwise
                                // the source model object, or the unknown sentinel when there is
                                // no tag. For example, two boxes in Source mode give two buckets,
                                // while Output mode puts both in one.
                                var sourceKey = unifySilhouettes ? SharedSilhouetteSource : tag?.Tag ?? UnknownSilhouetteSource;
                                // The first segment seen for a key creates its bucket and records
                                // the bucket's index; later segments with that key are added to
                                // it.
                                if (!silhouetteBucketIndex.TryGetValue(sourceKey, out int bucket))
                                {
                                    bucket = silhouettes.Count;
                                    silhouettes.Add((tag, []));
                                    silhouetteBucketIndex[sourceKey] = bucket;
                                }
                                silhouettes[bucket].Curves.Add(sil);
                            }
                            break;
                        }
                        case HiddenLineDrawingSegment.Visibility.Hidden:
                        {
                            // Hidden segments are emitted only when hidden curves are on, and
                            // hidden tangents additionally need tangents on.
                            if (!includeHiddenCurves)
                                break;
                            if (tangent && !includeTangents)
                                break;
                            var att = CreateMake2DAttributes(tag, sectioner, drawing.Settings.AttributesSource.Value, userTextKey, tangent ? hiddenTangentLayer : hiddenLayer, attributesCache, parentsBySourceTag);
                            // In Source and Object modes the hidden curves get a dashed linetype
                            // and grey colour explicitly; in Output mode they take their look from
                            // the Hidden layers.
                            if (drawing.Settings.AttributesSource.Value == ClippingDrawingSettings.AttributeSource.Source
                                || drawing.Settings.AttributesSource.Value == ClippingDrawingSettings.AttributeSource.Object)
                            {
                                att.Drafting = hiddenAttrs;
                                att.Display = hiddenDisplayAttrs;
                            }
                            att.Geometry = gooGeo;

                            // Tangent hidden segments go to the tangent list in either pass, other
                            // reflected ones to the reflected list, and the rest to HiddenLines.
                            if (tangent)
                                drawing.TangentHiddenLines.Add(att);
                            else if (reflected)
                                drawing.ReflectedHiddenLines.Add(att);
                            else
                                drawing.HiddenLines.Add(att);
                            break;
                        }
                    }
                }

                // Join the segments into whole contours: per source object when attributes are
                // per source object, one shared pass otherwise. Unjoined curves flow through as-is.
                foreach (var silhouette in silhouettes ?? [])
                {
                    // If joining fails and returns null, the bucket's unjoined curves are emitted
                    // as they are.
                    foreach (var joined in Curve.JoinCurves(silhouette.Curves, tol, false) ?? [.. silhouette.Curves])
                    {
                        var gooCurve = GH_Convert.ToGeometricGoo(joined);
                        if (gooCurve is null
                            || !gooCurve.IsValid)
                            continue;

                        // Unified contours can span several objects, so they get only the drawing
                        // stamp. Per-source contours take the source's attributes through the
                        // shared cache.
                        var silAttributes = unifySilhouettes
                            ? SilhouetteAttributes(userTextKey, silhouetteLayer, null)
                            : CreateMake2DAttributes(silhouette.Source, sectioner, drawing.Settings.AttributesSource.Value, userTextKey, silhouetteLayer, attributesCache, parentsBySourceTag);
                        silAttributes.Geometry = gooCurve;
                        drawing.SilhouetteLines.Add(silAttributes);
                    }
                }
            }
        }

        // Appends a parent to the ancestor chain, outermost first.
        internal static ModelObject[] Descend(ModelObject[] parents, ModelObject parent)
        {
            // Returns a new array instead of changing the input, so sibling members reached from
            // one parent each get their own chain. For example, [A] with B appended gives [A, B],
            // while [A] is unchanged.
            if (parents is null || parents.Length == 0)
                return [parent];
            var descended = new ModelObject[parents.Length + 1];
            Array.Copy(parents, descended, parents.Length);
            descended[parents.Length] = parent;
            return descended;
        }

        // Replaces by-parent display and drafting sources with the values effective through the
        // parent chain, and a by-parent section style with the effective one.
        internal static void ResolveParentSources(ModelObject source, ModelObject.Attributes attributes, ModelObject[] parents, ModelObject sectioner)
        {
            // A null source or null attributes is a no-op. Only properties whose source is "from
            // parent" are replaced, each by the value effective through the given chain.
            if (source is null
                || attributes is null)
                return;
            // The display colour is rewritten on a copy obtained with ToAttributes, then assigned
            // back.
            if (attributes.Display is { Color: ObjectDisplayColor.Value { Source: ObjectColorSource.ColorFromParent } })
            {
                var display = attributes.Display.ToAttributes();
                display.Color = source.EffectiveDisplayColor(parents);
                attributes.Display = display;
            }
            var drafting = attributes.Drafting;
            if (drafting is not null)
            {
                // Colour, linetype and line width are each checked separately; the drafting
                // attributes are replaced only when at least one of them changed.
                var fixup = drafting.ToAttributes();
                bool changed = false;
                if (drafting.Color is { Source: ObjectPlotColorSource.PlotColorFromParent })
                {
                    fixup.Color = source.EffectiveDraftingColor(parents);
                    changed = true;
                }
                if (drafting.Linetype is { Source: ObjectLinetypeSource.LinetypeFromParent })
                {
                    fixup.Linetype = source.EffectiveDraftingLinetype(parents);
                    changed = true;
                }
                if (drafting.LineWidth is { Source: ObjectPlotWeightSource.PlotWeightFromParent })
                {
                    fixup.LineWidth = source.EffectiveDraftingLineWidth(parents);
                    changed = true;
                }
                if (changed)
                    attributes.Drafting = fixup;
            }
            // A section style taken from the parent becomes the effective one for this chain and
            // sectioner.
            if (attributes.SectionStyle is { Source: ObjectSectionAttributesSource.FromParent })
                attributes.SectionStyle = source.EffectiveSectionStyle(parents, sectioner);
        }

        /// <summary>
        /// Derives the role written into user text from the output layer. The leaf name is prefixed
        /// by the pass name when the parent is a Parallel or Reflected layer. For example,
        /// "...::Background::Parallel::Visible" gives "Parallel Visible", and
        /// "...::Section::Curves" gives "Curves".
        /// </summary>
        private static string RoleFor(ModelLayer layer)
        {
            if (layer is null)
                return null;

            string leaf = layer.Name.ToString(), parent = layer.Parent.Stem.ToString();
            return IsPassName(parent) ? parent + " " + leaf : leaf;
        }

        private static bool IsPassName(string name) =>
            string.Equals(name, "Parallel", StringComparison.OrdinalIgnoreCase)
            || string.Equals(name, "Reflected", StringComparison.OrdinalIgnoreCase);

        // User text stamped on every emitted object: the drawing key with the layer role, plus
        // the source object id when known. An explicit role overrides the layer-derived one.
        private static KeyValuePair<string, string>[] StampFor(string userTextKey, ModelLayer layer, ModelObject source, string role = null)
        {
            // An explicit role replaces the one derived from the layer.
            var display = new KeyValuePair<string, string>(userTextKey, role ?? RoleFor(layer));
            // The source pair is added only when the source has an id. For example, key "Section
            // A" on a Parallel Visible layer gives ("Section A", "Parallel Visible") and
            // ("Source", the id).
            return source?.Id is not Guid id
                ? [display]
                : [display, new KeyValuePair<string, string>(SourceObjectKey, id.ToString())];
        }

        // Removes the keys starting with '$' from user text.
        private static ModelUserText WithoutInternalKeys(ModelUserText text)
        {
            if (text.IsDefaultOrEmpty)
                return text;
            // Keys whose first character is '$' are removed from the copied user text before the
            // drawing stamp is merged in; empty keys are kept.
            var reserved = text.Keys.Where(key => !string.IsNullOrEmpty(key) && key[0] == '$').ToArray();
            return reserved.Length > 0 ? text.RemoveRange(reserved) : text;
        }

        /// <summary>
        /// Builds attributes for a hidden-line segment in one of three ways. Source mode copies the
        /// source object's own attributes and keeps its layer. Object mode uses the effective
        /// attributes through the block parents and places them on the output layer. Output mode
        /// starts blank on the output layer. Every mode stamps the drawing key and the source id.
        /// </summary>
        private ModelObject.Attributes CreateMake2DAttributes(HiddenLineDrawingObject sourceObj, ModelObject sectioner, ClippingDrawingSettings.AttributeSource attributesSource, string userTextKey, ModelLayer layer, Dictionary<object, ModelObject.Attributes> cache, Dictionary<object, ModelObject[]> parentsBySourceTag, string role = null)
        {
            // The model object added to the hidden line drawing rides along as the tag.
            var tag = sourceObj?.Tag;
            ModelObject[] parents = null;
            if (tag is not null)
                parentsBySourceTag.TryGetValue(tag, out parents);
            var appended = StampFor(userTextKey, layer, tag as ModelObject, role);
            if (attributesSource == ClippingDrawingSettings.AttributeSource.Source)
            {
                ModelObject.Attributes attributes;
                // Cache entries are cloned before use, so the changes made per segment below never
                // reach the cached copy.
                if (tag is not null && cache.TryGetValue(tag, out var source))
                {
                    attributes = source.Clone() as ModelObject.Attributes;
                }
                else
                {
                    // A tag that is not ModelContent, or a missing tag, starts from blank
                    // attributes; a missing tag is not cached.
                    source = (tag as ModelContent)?.ToAttributes(false, false) as ModelObject.Attributes ?? new ModelObject.Attributes();
                    if (tag is not null)
                        cache[tag] = source;
                    attributes = source.Clone() as ModelObject.Attributes;
                }

                // By-parent values are resolved on the clone, using the parent chain recorded for
                // this tag when the geometry was added.
                ResolveParentSources(tag as ModelObject, attributes, parents, sectioner);

                attributes.UserText = WithoutInternalKeys(attributes.UserText).MergeRange(appended);
                // Source mode then resets the drafting colour to default with ClearDrafting, while
                // keeping the source's other drafting values.
                ClearDrafting(attributes);
                return attributes;
            }
            else if (attributesSource == ClippingDrawingSettings.AttributeSource.Object)
            {
                ModelObject.Attributes attributes;
                if (tag is not null && cache.TryGetValue(tag, out var source))
                {
                    attributes = source.Clone() as ModelObject.Attributes;
                }
                else
                {
                    source = (tag as ModelObject)?.ToEffectiveAttributes(parents, sectioner) ?? new ModelObject.Attributes();
                    // The runtime id is cleared on the cached snapshot as well as on each clone,
                    // so no copy carries it.
                    source.RuntimeId = null;
                    if (tag is not null)
                        cache[tag] = source;
                    attributes = source.Clone() as ModelObject.Attributes;
                }

                // The effective snapshot's own id would collide with the baked session object.
                attributes.RuntimeId = null;

                attributes.Layer = layer;

                attributes.UserText = WithoutInternalKeys(attributes.UserText).MergeRange(appended);
                // Object mode gives the plot colour a from-object source with the unset plot
                // colour.
                SetDefaultDrafting(attributes);
                return attributes;
            }
            else
            {
                // Output mode carries nothing from the source except its id in the stamp.
                var attributes = new ModelObject.Attributes() { Layer = layer };
                attributes.UserText = new ModelUserText(appended);

                return attributes;
            }
        }

        // Silhouette contours shared across source objects carry no source-derived attributes.
        private static ModelObject.Attributes SilhouetteAttributes(string userTextKey, ModelLayer layer, ModelObject source)
        {
            // Blank attributes on the given layer with only the stamp; the shared silhouette
            // caller passes a null source, so only the drawing key pair is written.
            var attributes = new ModelObject.Attributes() { Layer = layer };
            attributes.UserText = new ModelUserText(StampFor(userTextKey, layer, source));

            return attributes;
        }

        /// <summary>
        /// Maps a segment's tag back to the top-level input object through the index recorded by
        /// AddMake2DGeometry. A null tag, unknown tag or out-of-range index gives null, which the
        /// caller treats as cut.
        /// </summary>
        private static ModelObject ResolveMake2DOwner(ModelObject[] objs, Dictionary<object, int> ownerIndexBySourceTag, object tag)
        {
            if (tag is null)
                return null;
            if (!ownerIndexBySourceTag.TryGetValue(tag, out var ownerIndex))
                return null;
            if (ownerIndex < 0 || ownerIndex >= objs.Length)
                return null;
            return objs[ownerIndex];
        }

        /// <summary>
        /// Adds one model object's geometry to the hidden-line parameters and returns how many
        /// pieces were accepted. Clipping planes, annotations and unconvertible or unsupported
        /// geometry add nothing. Block members are added recursively under the top-level object's
        /// index. For example, a block at index 2 with three members maps all three to 2 and
        /// returns 3 when all are accepted.
        /// </summary>
        private int AddMake2DGeometry(HiddenLineDrawingParameters hld, ModelObject modelObject, int index, Transform xform, Dictionary<object, int> ownerIndexBySourceTag, Dictionary<object, ModelObject[]> parentsBySourceTag, ModelObject[] parents = null)
        {
            var raw = modelObject?.Geometry;
            if (raw is null)
                return 0;
            if (raw is GH_ClippingPlane)
                return 0;

            // Annotations are drawn by their own pass.
            if (IsAnnotationGeometry(raw))
                return 0;

            // Add block members with the combined transform, all owned by the top-level object.
            if (raw is GH_InstanceReference repeat)
            {
                int added = 0;
                var definition = repeat.InstanceDefinition;
                if (definition?.Objects is not null)
                {
                    var combined = xform * repeat.ModelTransform;
                    foreach (var child in definition.Objects)
                    {
                        if (child is null)
                            continue;

                        // Each member keeps the top-level index and gets the chain of parents
                        // extended by this block; null members are skipped.
                        added += AddMake2DGeometry(hld, child, index, combined, ownerIndexBySourceTag, parentsBySourceTag, Descend(parents, modelObject));
                    }
                }
                return added;
            }

            GeometryBase geometry = null;
            if (raw is GH_SubD subd)
            {
                // SubD is converted to a Brep before being added; other goo goes through the
                // generic converter.
                geometry = subd.Value.ToBrep();
            }
            else
            {
                geometry = GH_Convert.ToGeometryBase(raw);
            }

            if (geometry is null)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Data of type {raw.TypeName} could not be converted into Rhino geometry.");
                return 0;
            }
            // A clipping plane surface reached through conversion is skipped, as a
            // GH_ClippingPlane is above.
            if (geometry is ClippingPlaneSurface)
                return 0;
            // The model object is passed as the tag, which comes back on each segment's
            // SourceObject.Tag for attributes and ownership.
            if (!hld.AddGeometry(geometry, xform, modelObject, true))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Geometry of type {geometry.GetType().Name} is not supported for hidden line drawings.");
                return 0;
            }

            // Ownership and parents are recorded only after the geometry has been accepted, so
            // failed pieces leave no entries.
            ownerIndexBySourceTag[modelObject] = index;
            parentsBySourceTag[modelObject] = parents;
            return 1;
        }

        /// <summary>
        /// Colours a section point or curve with the section style's boundary colour, as a
        /// from-object display colour with the plot colour set to follow display. Nothing changes
        /// in Output mode, when the boundary is hidden, or when the boundary colour is unset or
        /// fully transparent.
        /// </summary>
        private static void ApplyBoundaryColor(ModelObject.Attributes attributes, ModelSectionStyle style, ClippingDrawingSettings.AttributeSource attributesSource)
        {
            if (attributesSource == ClippingDrawingSettings.AttributeSource.Output)
                return;

            if (style?.IsBoundaryVisible != true
                || !IsColorSpecified(style.BoundaryColor))
                return;

            var display = attributes.Display is not null ? attributes.Display.ToAttributes() : default;
            var drafting = attributes.Drafting is not null ? attributes.Drafting.ToAttributes() : default;

            display.Color = new ObjectDisplayColor.Value(ObjectColorSource.ColorFromObject, style.BoundaryColor.Value);
            drafting.Color = (ObjectDraftingColor.Value)ObjectDraftingColor.ByDisplay;

            attributes.Display = display;
            attributes.Drafting = drafting;
        }

        private static bool IsColorSpecified(Color? color)
        {
            // A colour counts as specified only when present with non-zero alpha, so
            // Color.Transparent counts as unset.
            return color.HasValue && color.Value.A != 0;
        }

        private static ItemColorSource BoundaryColorSourceFor(Color? styleColor, bool unifyOnOutputLayer)
        {
            // Object colour only when the output is not unified on layers and the style gives a
            // colour; otherwise the layer colour.
            return !unifyOnOutputLayer && IsColorSpecified(styleColor)
                ? ItemColorSource.ColorFromObject
                : ItemColorSource.ColorFromLayer;
        }

        private static ItemColorSource PlotColorSourceFor(Color? styleColor, ClippingDrawingSettings.AttributeSource attributesSource)
        {
            // Output mode always takes the plot colour from the layer; a specified print colour
            // takes it from the object. Otherwise Object mode takes it from the object and Source
            // mode from the layer.
            if (attributesSource == ClippingDrawingSettings.AttributeSource.Output)
                return ItemColorSource.ColorFromLayer;

            if (IsColorSpecified(styleColor))
                return ItemColorSource.ColorFromObject;

            return attributesSource == ClippingDrawingSettings.AttributeSource.Object
                ? ItemColorSource.ColorFromObject
                : ItemColorSource.ColorFromLayer;
        }

        /// <summary>
        /// Resets the drafting colour to its default on a copy and assigns the copy back;
        /// attributes with no drafting are left alone.
        /// </summary>
        private static void ClearDrafting(ModelObject.Attributes attributes)
        {
            if (attributes?.Drafting is null)
                return;

            var drafting = attributes.Drafting.ToAttributes();
            drafting.Color = default;

            attributes.Drafting = drafting;
        }

        /// <summary>
        /// Forces a from-object plot colour with the unset colour, creating drafting attributes if
        /// there were none.
        /// </summary>
        private static void SetDefaultDrafting(ModelObject.Attributes attributes)
        {
            if (attributes is null)
                return;

            var drafting = attributes.Drafting is not null
                ? attributes.Drafting.ToAttributes()
                : default;

            drafting.Color = new ObjectDraftingColor.Value(ObjectPlotColorSource.PlotColorFromObject, UnsetPlotColor);

            attributes.Drafting = drafting;
        }

        /// <summary>
        /// Copies the linetype's pattern, width, units, caps, joins and taper into new linetype
        /// attributes. A null or None linetype gives null, and the hatch then keeps its drafting
        /// linetype.
        /// </summary>
        private static ModelLinetype AsCustomLinetype(ModelLinetype linetype)
        {
            if (linetype is null || linetype.IsNone)
                return null;

            return new ModelLinetype.Attributes
            {
                Segments = linetype.Segments,
                Width = linetype.Width,
                WidthUnits = linetype.WidthUnits,
                CapStyle = linetype.CapStyle,
                JoinStyle = linetype.JoinStyle,
                TaperPoints = linetype.TaperPoints,
            };
        }

        private static bool IsLineWeightSpecified(double? weight)
        {
            // Null, NaN and values at or below -1.1 count as unspecified. For example, -1.0
            // passes, while the -10.0 by-object sentinel fails.
            return weight.HasValue && !double.IsNaN(weight.Value) && weight.Value > -1.1;
        }

        /// <summary>
        /// Boundary plot weight returned when no explicit weight applies; it fails
        /// IsLineWeightSpecified, so it is never mistaken for a real width.
        /// </summary>
        private const double BoundaryPlotWeightByObject = -10.0;

        /// <summary>
        /// Converts the boundary linetype's width to millimetres when it has a linetype, units and
        /// a positive width. None units fail; unset units fall back to the active document's model
        /// units, or millimetres with no document. For example, 0.5 cm gives 5.
        /// </summary>
        private static bool BoundaryLinetypeWidthMm(ModelSectionStyle style, out double widthMm)
        {
            widthMm = 0.0;

            var linetype = style?.BoundaryLinetype;
            if (linetype is null || linetype.IsNone)
                return false;

            if (!linetype.WidthUnits.HasValue)
                return false;

            var width = linetype.Width;
            if (width is null || !(width.Value > 0.0))
                return false;

            var units = linetype.WidthUnits.Value.ToLengthUnit();
            if (LengthUnit.IsNone(ref units))
                return false;

            if (LengthUnit.IsUnset(ref units))
                units = RhinoDoc.ActiveDoc?.ModelUnits ?? LengthUnit.Millimeters;

            widthMm = width.Value * LengthUnit.Scale(ref units, ref LengthUnit.Millimeters);
            return true;
        }

        /// <summary>
        /// Chooses the hatch boundary's plot weight. Output mode gives the sentinel, and a
        /// specified style weight wins otherwise. Else the width is the layer weight (always in
        /// Source mode, or when drafting width is by layer or parent), or the drafting width in
        /// Object mode. A zero width falls back to the linetype width in millimetres.
        /// </summary>
        private static double BoundaryPlotWeightFor(ModelSectionStyle style, ModelLayer layer, ObjectDrafting.Attributes drafting, ClippingDrawingSettings.AttributeSource attributesSource)
        {
            if (attributesSource == ClippingDrawingSettings.AttributeSource.Output)
                return BoundaryPlotWeightByObject;

            if (IsLineWeightSpecified(style?.BoundaryLineWeight))
                return style.BoundaryLineWeight.Value;

            bool drawAsObject = attributesSource != ClippingDrawingSettings.AttributeSource.Object;
            double weight = layer?.LineWeight ?? 0.0;
            var lineWidth = drafting.LineWidth;
            var weightSource = lineWidth.HasValue ? lineWidth.Value.Source : ObjectPlotWeightSource.PlotWeightFromLayer;
            bool weightIsLayerSource = weightSource == ObjectPlotWeightSource.PlotWeightFromLayer
                || weightSource == ObjectPlotWeightSource.PlotWeightFromParent;
            double width = drawAsObject || weightIsLayerSource
                ? weight
                : lineWidth.HasValue ? lineWidth.Value.Width : 0.0;

            if (width == 0.0 && BoundaryLinetypeWidthMm(style, out double linetypeWidth))
                return linetypeWidth;

            // Only a Source-mode result whose drafting width is not by layer or parent is returned
            // as a real width. For example, in Source mode with a layer weight of 0.25 and an
            // object width source it returns 0.25, while Object mode gives the sentinel.
            return drawAsObject && !weightIsLayerSource ? width : BoundaryPlotWeightByObject;
        }

        private static bool IsSolidGeometry(IGH_GeometricGoo goo)
        {
            // Decides whether section surfaces are allowed, and feeds the hatch rule. A valid
            // GH_Box always counts as solid; the other types ask their geometry, and a null value
            // counts as not solid.
            return goo switch
            {
                GH_Brep brep => brep.Value?.IsSolid == true,
                GH_Box box => box.Value.IsValid,
                GH_Surface srf => srf.Value?.IsSolid == true,
                GH_Extrusion ext => ext.Value?.IsSolid == true,
                GH_SubD subd => subd.Value?.IsSolid == true,
                GH_Mesh mesh => mesh.Value?.IsSolid == true,
                _ => false
            };
        }

        /// <summary>
        /// Moves section results from an object's local block space back to world space; curves are
        /// transformed in place and points are overwritten in the array. An identity transform
        /// returns at once.
        /// </summary>
        private static void TransformToWorld(Curve[] curves, Point3d[] points, Transform xform)
        {
            if (xform.IsIdentity)
                return;
            if (curves is not null)
                for (var i = 0; i < curves.Length; i++)
                    curves[i]?.Transform(xform);
            if (points is not null)
                for (var i = 0; i < points.Length; i++)
                    points[i].Transform(xform);
        }

        private void SimplifySectionCurves(Curve[] curves, double tolerance)
        {
            if (curves is null)
                return;

            // The angle tolerance is the document's, capped at SimplifyMaxAngleToleranceRadians. A
            // curve is replaced only when Simplify returns a valid result, otherwise the original
            // stays.
            var angleTolerance = Math.Min(GH_Component.DocumentAngleTolerance(), SimplifyMaxAngleToleranceRadians);
            for (var i = 0; i < curves.Length; i++)
            {
                var simplified = curves[i]?.Simplify(CurveSimplifyOptions.All, tolerance, angleTolerance);
                if (simplified is not null && simplified.IsValid)
                    curves[i] = simplified;
            }
        }

        // Reverses planar section curves whose plane normal points along the clipping plane normal.
        private static void OrientSectionCurves(Curve[] curves, Plane clipPlane, double tolerance)
        {
            // Curves that are not planar within tolerance keep their direction; a planar one is
            // reversed when its plane normal points along the clipping plane normal, so kept loops
            // end up facing against it.
            if (curves is null)
                return;

            for (var i = 0; i < curves.Length; i++)
            {
                Plane plane = Plane.Unset;

                if (curves[i] is not null
                    && curves[i].TryGetPlane(out plane, tolerance)
                    && plane.Normal * clipPlane.Normal > 0)
                {
                    curves[i].Reverse();
                }
            }
        }

        // True only when both parameters sit on the start/end seam of a closed curve, where
        // Intersection.CurvePlane can report the same point twice.
        private static bool AreParametersOnSeam(Curve curve, double t0, double t1)
        {
            if (!curve.IsClosed)
                return false;
            // Each parameter must lie within RhinoMath.ZeroTolerance of either domain end. For
            // example, on domain [0, 1], hits at 0 and 1 are a seam pair, while 0 and 0.5 are not.
            var domain = curve.Domain;
            var d0 = Math.Min(Math.Abs(domain.T0 - t0), Math.Abs(domain.T1 - t0));
            if (d0 > RhinoMath.ZeroTolerance)
                return false;
            var d1 = Math.Min(Math.Abs(domain.T0 - t1), Math.Abs(domain.T1 - t1));
            return d1 <= RhinoMath.ZeroTolerance;
        }

        // Points where a curve meets the plane; an overlap contributes both of its ends.
        private static Point3d[] FindCurvePlaneIntersections(object geometry, Plane plane, double tolerance)
        {
            // Converts the goo to a curve with secondary conversion. Goo that cannot be converted,
            // or a curve with no hits, gives null, which leaves the point output empty.
            Curve curve = null;
            if (GH_Convert.ToCurve(geometry, ref curve, GH_Conversion.Secondary))
            {
                var intersections = Intersection.CurvePlane(curve, plane, tolerance);
                if (intersections != null && intersections.Count > 0)
                {
                    var pts = new List<Point3d>(intersections.Count);
                    for (var i = 0; i < intersections.Count; i++)
                    {
                        // Drop the seam duplicate at both curve ends; interior hits stand alone.
                        if (i > 0 && i == intersections.Count - 1
                            && AreParametersOnSeam(curve, intersections[0].ParameterA, intersections[i].ParameterA))
                            continue;

                        pts.Add(intersections[i].PointA);
                        if (intersections[i].IsOverlap)
                            pts.Add(intersections[i].PointA2);
                    }
                    return pts.ToArray();
                }
            }
            return null;
        }

        /// <summary>
        /// Builds attributes for a section or annotation output, following the same three modes as
        /// CreateMake2DAttributes but without a cache. Source mode casts the object to
        /// ModelContent, copies its attributes and resolves by-parent values; Object mode takes the
        /// effective attributes.
        /// </summary>
        private ModelObject.Attributes CreateAttributesForObject(ModelObject obj, ModelObject sectioner, ClippingDrawingSettings.AttributeSource attributesSource, string userTextKey, ModelLayer layer, ModelObject[] parents = null, string role = null)
        {
            // Start from the source object when carrying its attributes; otherwise a blank set.
            var attributes = new ModelObject.Attributes();

            if (attributesSource == ClippingDrawingSettings.AttributeSource.Source)
            {
                attributes = ((ModelContent)obj).ToAttributes(false, false) as ModelObject.Attributes;
                ResolveParentSources(obj, attributes, parents, sectioner);
            }
            else if (attributesSource == ClippingDrawingSettings.AttributeSource.Object)
            {
                attributes = obj.ToEffectiveAttributes(parents, sectioner);

                // The effective snapshot's own id would collide with the baked session object;
                // the appended source-object key carries the lineage instead.
                attributes.RuntimeId = null;
            }

            // Source mode keeps the source object's own layer.
            if (attributesSource != ClippingDrawingSettings.AttributeSource.Source)
                attributes.Layer = layer;

            // Stamp the drawing key and the source id onto the user text.
            attributes.UserText = WithoutInternalKeys(attributes.UserText).MergeRange(StampFor(userTextKey, layer, obj, role));

            // As in the hidden-line path, Source mode has its drafting colour reset by
            // ClearDrafting, and Object mode gets the from-object unset plot colour.
            if (attributesSource == ClippingDrawingSettings.AttributeSource.Source)
                ClearDrafting(attributes);
            else if (attributesSource == ClippingDrawingSettings.AttributeSource.Object)
                SetDefaultDrafting(attributes);

            return attributes;
        }

        /// <summary>
        /// Cuts one object with the clipping plane and emits its section points, curves and, when
        /// enabled, planar surfaces and hatches. The object and its owner are marked as cut
        /// whenever anything is found. Block members are cut in their local space with the plane
        /// moved by the inverse of the combined transform, and the results are moved back to world.
        /// </summary>
        private void ComputeSectionDrawing(ModelObject obj, ModelObject sectioner, Transform xform, Instance drawing, CancellationToken token, ModelObject owner, ModelObject[] parents = null)
        {
            if (token.IsCancellationRequested) return;

            if (obj is null
                || sectioner is null)
                return;

            // Annotations are handled by the annotation pass.
            if (IsAnnotationGeometry(obj.Geometry))
                return;

            Curve[] crvs = null;
            Point3d[] pnts = null;

            double tol = GH_Component.DocumentTolerance();

            // The world plane is kept for orienting curves later; a copy is moved into the
            // object's local space for the intersections.
            var plane = ((PlaneSurface)drawing.ClipPlane.Value).Plane;
            var clipPlane = plane;
            xform.TryGetInverse(out var inverse);
            clipPlane.Transform(inverse);

            // Goo with no bounding box is skipped before any intersection is attempted.
            var box = obj.Geometry?.Boundingbox;
            if (box is null)
                return;

            var bounds = box.Value;
            // Boxes that are valid but degenerate (codes 1 to 3) are padded by InflateFlatBox,
            // then every box grows by 5 units on each side before a plane surface is built through
            // it.
            var degeneracy = bounds.IsDegenerate(tol);
            if (degeneracy > 0
                && degeneracy < 4)
            {
                InflateFlatBox(ref bounds);
            }

            bounds.Inflate(5.0);

            // If no valid plane surface can be made through the grown box, the object is skipped
            // with an error.
            var surface = PlaneSurface.CreateThroughBox(clipPlane, bounds);
            if (surface is null
                || !surface.IsValid)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Failed to create section plane surface.");
                return;
            }

            // Curve-like goo gives only intersection points. Breps, boxes, surfaces, extrusions
            // and SubDs (the last three through Brep) give curves and points. Meshes give
            // polylines. Blocks and groups recurse and return. Any other non-null goo gets the
            // curve test, which gives null if it is not a curve.
            switch (obj.Geometry)
            {
                case GH_Arc _:
                case GH_Circle _:
                case GH_Line _:
                case GH_Rectangle _:
                case GH_Curve _:
                {
                    pnts = FindCurvePlaneIntersections(obj.Geometry, clipPlane, tol);
                    break;
                }
                case GH_Brep brep:
                {
                    Intersection.BrepPlane(brep.Value, clipPlane, tol, true, out crvs, out pnts);
                    break;
                }
                case GH_Box box1:
                {
                    var bbox = box1.Value;
                    Intersection.BrepPlane(bbox.ToBrep(), clipPlane, tol, true, out crvs, out pnts);
                    break;
                }
                case GH_Surface srf:
                {
                    Intersection.BrepPlane(srf.Value, clipPlane, tol, true, out crvs, out pnts);
                    break;
                }
                case GH_Extrusion ext:
                {
                    Intersection.BrepPlane(ext.Value.ToBrep(), clipPlane, tol, true, out crvs, out pnts);
                    break;
                }
                case GH_SubD subd:
                {
                    Intersection.BrepPlane(subd.Value.ToBrep(), clipPlane, tol, true, out crvs, out pnts);
                    break;
                }
                case GH_Mesh mesh:
                {
                    // Mesh intersections use the document tolerance scaled by RhinoCommon's mesh
                    // coefficient, and each polyline becomes a PolylineCurve; meshes produce no
                    // points.
                    var segments = Intersection.MeshPlane(mesh.Value, null, clipPlane, tol * Intersection.MeshIntersectionsTolerancesCoefficient);
                    crvs = segments?.Select(x => new PolylineCurve(x)).ToArray();
                    break;
                }
                case GH_InstanceReference r:
                {
                    // Section each block member with the combined transform.
                    if (r.InstanceDefinition?.Objects is not null)
                    {
                        // Members are cut with the combined transform, keep the top-level owner,
                        // and extend the chain of parents; this call itself emits nothing for the
                        // block.
                        var combined = xform * r.ModelTransform;
                        foreach (var child in r.InstanceDefinition.Objects)
                            ComputeSectionDrawing(child, sectioner, combined, drawing, token, owner, Descend(parents, obj));
                    }
                    return;
                }
                case GH_GeometryGroup grp:
                {
                    foreach (var member in grp.Objects)
                    {
                        // Group members keep the current transform, owner and parents.
                        ComputeSectionDrawing(Grasshopper.Rhinoceros.Model.ModelObject.Cast(member), sectioner, xform, drawing, token, owner, parents);
                    }
                    return;
                }
                case { }:
                {
                    pnts = FindCurvePlaneIntersections(obj.Geometry, clipPlane, tol);
                    break;
                }
            }

            // The section style effective through the parent chain for this sectioner drives
            // boundary colours and the hatch settings.
            var effective = obj.EffectiveSectionStyle(parents, sectioner);

            // For example, "Clipping Drawings::Section::" to which "Points", "Curves", "Surfaces"
            // or "Hatches" is appended.
            string rootLayerName = GetRootLayerName(drawing.RootLayer) + DefaultSectionLayerName;
            string userTextKey = sectioner.Name.IsDefaultOrEmpty ? "Unnamed Clipping Plane" : sectioner.Name.ToString();

            // Results move back to world space before any output is built, so points and curves
            // are stored in world coordinates.
            TransformToWorld(crvs, pnts, xform);

            if (pnts is not null
                && pnts.Length > 0)
            {
                var pointsLayer = GetOrCreateLayer(rootLayerName + "Points");
                // Each intersection point becomes its own output object with the object's
                // attributes and boundary colour.
                foreach (var p in pnts)
                {
                    var pntAttributes = CreateAttributesForObject(obj, sectioner, drawing.Settings.AttributesSource.Value, userTextKey, pointsLayer, parents);

                    pntAttributes.Geometry = new GH_Point(p);

                    ApplyBoundaryColor(pntAttributes, effective, drawing.Settings.AttributesSource.Value);

                    drawing.Points.Add(pntAttributes);
                }
            }

            // The owner is marked as cut, falling back to the object itself when there is none, so
            // the hidden-line pass sends the owner's visible curves to Visible rather than Visible
            // Not Sectioned.
            if ((crvs is not null && crvs.Length > 0)
                || (pnts is not null && pnts.Length > 0))
                // The top-level owner marks the object as cut for the background pass.
                drawing.CutObjectsSet.Add(owner ?? obj);

            if (crvs is null
                || crvs.Length == 0)
            {
                return;
            }

            // Pieces are joined before simplifying and orienting, so those steps act on whole
            // loops.
            crvs = Curve.JoinCurves(crvs, tol, false);
            SimplifySectionCurves(crvs, tol);
            OrientSectionCurves(crvs, plane, tol);

            bool isSolid = IsSolidGeometry(obj.Geometry);

            // Surfaces need the SectionSurface setting and solid geometry. Hatches need the
            // SectionHatch setting, a pattern that is not None, and either solid geometry or the
            // ClosedCurves fill rule. For example, a cut through an open surface can still be
            // hatched under ClosedCurves.
            bool includeSurface = drawing.Settings.SectionSurface == true && isSolid;
            var hatchPattern = effective?.HatchPattern;
            var hatchFillRule = effective?.SectionFillRule ?? ObjectSectionFillRule.ClosedCurves;
            bool includeHatch = drawing.Settings.SectionHatch == true
                && hatchPattern is not null
                && !hatchPattern.IsNone
                && (isSolid || hatchFillRule == ObjectSectionFillRule.ClosedCurves);

            var curvesLayer = GetOrCreateLayer(rootLayerName + "Curves");
            var surfacesLayer = includeSurface ? GetOrCreateLayer(rootLayerName + "Surfaces") : null;
            var hatchesLayer = includeHatch ? GetOrCreateLayer(rootLayerName + "Hatches") : null;

            // Every joined curve becomes a Curves output, whether it is open or closed.
            foreach (var curve in crvs)
            {
                if (token.IsCancellationRequested) break;

                var crvAttributes = CreateAttributesForObject(obj, sectioner, drawing.Settings.AttributesSource.Value, userTextKey, curvesLayer, parents);

                crvAttributes.Geometry = GH_Convert.ToGeometricGoo(curve);

                ApplyBoundaryColor(crvAttributes, effective, drawing.Settings.AttributesSource.Value);

                drawing.Curves.Add(crvAttributes);
            }

            if (includeSurface || includeHatch)
            {
                // Open or invalid curves are skipped, and the empty slots are filtered out
                // afterward.
                var closedCurves = new Curve[crvs.Length];

                for (int i = 0; i < crvs.Length; i++)
                {
                    if (token.IsCancellationRequested) break;

                    var srfCurve = crvs[i];
                    if (srfCurve is null
                        || !srfCurve.IsValid
                        || !srfCurve.IsClosed)
                        continue;

                    // Only a one-curve section's nesting affects planar breps, so only
                    // split multi-member sections need consistently oriented boundaries.
                    if (crvs.Length > 1 && srfCurve.ClosedCurveOrientation(plane) < 0)
                        srfCurve.Reverse();

                    // A multi-curve section's loops have their orientation made consistent against
                    // the plane before surfaces or hatches are built from them.
                    closedCurves[i] = srfCurve;
                }

                closedCurves = closedCurves.Where(c => c is not null).ToArray();

                if (closedCurves.Length == 0)
                    return;

                if (includeSurface)
                {
                    // Every planar Brep with at least one face becomes a Surfaces output with its
                    // own attributes.
                    var breps = Brep.CreatePlanarBreps(closedCurves, tol);
                    if (breps is not null)
                    {
                        foreach (var brep in breps)
                        {
                            if (token.IsCancellationRequested) break;

                            if (brep.Faces.Count >= 1)
                            {
                                var srfAttributes = CreateAttributesForObject(obj, sectioner, drawing.Settings.AttributesSource.Value, userTextKey, surfacesLayer, parents);

                                srfAttributes.Geometry = new GH_Brep(brep);

                                drawing.Surfaces.Add(srfAttributes);
                            }
                        }
                    }
                }

                if (includeHatch)
                {
                    bool attributesFromOutput = drawing.Settings.AttributesSource.Value == ClippingDrawingSettings.AttributeSource.Output;

                    // Hatches are built from the closed loops, with the style's rotation and scale
                    // defaulting to 0 and 1.
                    var hatches = Hatch.Create(closedCurves, -1, effective?.HatchRotation ?? 0.0, effective?.HatchScale ?? 1.0, tol);
                    if (hatches is not null)
                    {
                        foreach (var hatch in hatches)
                        {
                            if (token.IsCancellationRequested) break;

                            var hatchAttributes = CreateAttributesForObject(obj, sectioner, drawing.Settings.AttributesSource.Value, userTextKey, hatchesLayer, parents);
                            // Editable copies of the drafting and display attributes; they are
                            // reassigned at the end, after the edits below.
                            var hatchDrafting = hatchAttributes.Drafting?.ToAttributes() ?? default;
                            var hatchDisplay = hatchAttributes.Display?.ToAttributes() ?? default;

                            // A valid hatch pattern line weight from the style becomes a
                            // from-object plot width.
                            if (IsLineWeightSpecified(effective?.HatchPatternLineWeight))
                                hatchDrafting.LineWidth = new ObjectDraftingLineWidth.Value(ObjectPlotWeightSource.PlotWeightFromObject, effective.HatchPatternLineWeight.Value);

                            // The hatch carries the style's boundary visibility, colours, plot
                            // weight and background fills. Missing values default to a visible
                            // boundary and transparent colours.
                            hatchAttributes.Geometry = new GH_Hatch(hatch, hatchPattern)
                            {
                                BoundaryVisible = effective?.IsBoundaryVisible ?? true,
                                BoundaryColor = effective?.BoundaryColor ?? Color.Transparent,
                                BoundaryColorSource = BoundaryColorSourceFor(effective?.BoundaryColor, attributesFromOutput),
                                BoundaryPlotColor = IsColorSpecified(effective?.BoundaryPrintColor) ? effective.BoundaryPrintColor.Value : Grasshopper.Rhinoceros.ModelColors.ColorNone,
                                BoundaryPlotColorSource = PlotColorSourceFor(effective?.BoundaryPrintColor, drawing.Settings.AttributesSource.Value),
                                BoundaryPlotWeightMillimeters = BoundaryPlotWeightFor(effective, hatchAttributes.Layer, hatchDrafting, drawing.Settings.AttributesSource.Value),
                                BackgroundColor = effective?.BackgroundFillColor ?? Color.Transparent,
                                BackgroundPlotColor = effective?.BackgroundFillPrintColor ?? Color.Transparent,
                            };

                            // Only Source and Object modes copy the style's pattern colours,
                            // boundary linetype and the section style onto the hatch. Output mode
                            // relies on the Hatches layer.
                            if (effective is not null
                                && (drawing.Settings.AttributesSource.Value == ClippingDrawingSettings.AttributeSource.Source
                                    || drawing.Settings.AttributesSource.Value == ClippingDrawingSettings.AttributeSource.Object))
                            {
                                if (IsColorSpecified(effective.HatchPatternColor))
                                    hatchDisplay.Color = new ObjectDisplayColor.Value(ObjectColorSource.ColorFromObject, effective.HatchPatternColor.Value);

                                if (IsColorSpecified(effective.HatchPatternPrintColor))
                                    hatchDrafting.Color = new ObjectDraftingColor.Value(ObjectPlotColorSource.PlotColorFromObject, effective.HatchPatternPrintColor.Value);
                                else if (drawing.Settings.AttributesSource.Value == ClippingDrawingSettings.AttributeSource.Object)
                                    hatchDrafting.Color = new ObjectDraftingColor.Value(ObjectPlotColorSource.PlotColorFromObject, UnsetPlotColor);

                                var hatchLinetype = AsCustomLinetype(effective.BoundaryLinetype);
                                if (hatchLinetype is not null)
                                    hatchDrafting.Linetype = new ObjectDraftingLinetype.Value(ObjectLinetypeSource.LinetypeFromObject, hatchLinetype);

                                hatchAttributes.SectionStyle = new ObjectSectionStyle.Value(ObjectSectionAttributesSource.FromObject, effective);
                            }

                            hatchAttributes.Display = hatchDisplay;
                            hatchAttributes.Drafting = hatchDrafting;

                            drawing.Hatches.Add(hatchAttributes);
                        }
                    }
                }
            }
        }

        // The block definition named after the clipping plane holds the baked drawing.
        private (ModelInstanceDefinition Definition, Transform Xform) CreateBlockDefinition(Instance drawing, Plane plane, Point3d? referencePoint)
        {
            // An empty block name gives no definition and the identity transform.
            if (string.IsNullOrEmpty(drawing.BlockName)
                || drawing is null)
                return (null, Transform.Identity);
            // The definition's geometry is moved from the clipping plane to world XY, with the
            // plane origin set at the reference point's projection.
            var xform = GetOrientToWorldXYTransform(drawing);
            var definition = new ModelInstanceDefinition.Attributes();
            definition.Name = drawing.BlockName;
            // Each collected object, label included, is copied into a block member whose geometry
            // is transformed to XY.
            definition.Objects = drawing.AllObjects().OfType<Grasshopper.Rhinoceros.Model.ModelObject>().Select(obj =>
            {
                var attributes = obj.ToAttributes();
                attributes.Geometry = obj.Geometry?.Transform(xform);
                return (Grasshopper.Rhinoceros.Model.ModelObject)attributes;
            }).ToArray();

            return (definition, xform);
        }

        private Grasshopper.Rhinoceros.Model.ModelObject CreateBlockInstance(Instance instance)
        {
            var plane = ((PlaneSurface)instance.ClipPlane.Value).Plane;
            var definition = CreateBlockDefinition(instance, plane, instance.ReferencePoint);
            if (definition.Definition is null)
                return null;
            definition.Xform.TryGetInverse(out var inverse);
            // The instance uses the inverse transform, so placing the block puts the drawing back
            // on the clipping plane where it was computed.
            var repeat = new GH_InstanceReference(inverse, definition.Definition);
            // With a valid target plane, the block's own frame is mapped onto the target, so the
            // projected reference point lands on the target plane's origin.
            if (instance.TargetPlane.HasValue && instance.TargetPlane.Value.IsValid)
            {
                var repeatPlane = Plane.WorldXY;
                repeatPlane.Transform(repeat.ModelTransform);
                repeat.Transform(Transform.PlaneToPlane(repeatPlane, instance.TargetPlane.Value));
            }

            // The block instance goes on the root layer itself.
            var attributes = new ModelObject.Attributes
            {
                Geometry = repeat,
                Layer = GetOrCreateLayer(GetRootLayerName(instance.RootLayer)),
            };
            return attributes;
        }

        /// <summary>
        /// Gives the transform from the clipping plane to world XY about a reference origin.
        /// Priority is the Ref Point input, then the centre of the collected geometry's box, then
        /// the world origin. The point is projected onto the plane. An invalid clipping surface or
        /// plane gives the identity.
        /// </summary>
        private Transform GetOrientToWorldXYTransform(Instance instance)
        {
            if (instance.ClipPlane.Value is null
                || !instance.ClipPlane.Value.IsValid)
                return Transform.Identity;

            var ptRef = Point3d.Origin;
            var box = instance.GetBoundingBox();
            if (box.IsValid)
                ptRef = box.Center;

            if (instance.ReferencePoint.HasValue && instance.ReferencePoint.Value.IsValid)
                ptRef = instance.ReferencePoint.Value;

            var plane = Plane.Unset;
            instance.ClipPlane.CastTo(out plane);
            if (plane == Plane.Unset
              || !plane.IsValid)
                return Transform.Identity;

            var closestPoint = plane.ClosestPoint(ptRef);
            plane.Origin = closestPoint;

            return Transform.PlaneToPlane(plane, Plane.WorldXY);
        }

        /// <summary>
        /// When a valid target plane is set, moves the stored output lists from the clipping plane
        /// to world XY and on to the target plane. This runs after the block has been built from
        /// the untransformed parts.
        /// </summary>
        private void ReorientDrawingParts(Instance instance)
        {

            void TransformAllGeometry(Transform xform)
            {

                // Each list is transformed only when an output parameter with the matching name
                // exists; items whose Attribs is null are skipped.
                if (Params.IndexOfOutputParam("Label") >= 0
                    && instance.Label.Attribs is not null)
                    instance.Label.Attribs.Transform(xform);

                if (Params.IndexOfOutputParam("Points") >= 0)
                    instance.Points.ForEach(p => { if (p.Attribs is not null) p.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam("Curves") >= 0)
                    instance.Curves.ForEach(e => { if (e.Attribs is not null) e.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam("Hatches") >= 0)
                    instance.Hatches.ForEach(h => { if (h.Attribs is not null) h.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam("Surfaces") >= 0)
                    instance.Surfaces.ForEach(s => { if (s.Attribs is not null) s.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam("Visible") >= 0)
                    instance.VisibleLines.ForEach(vl => { if (vl.Attribs is not null) vl.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam("Visible Not Cut") >= 0)
                    instance.VisibleNotCutLines.ForEach(vnc => { if (vnc.Attribs is not null) vnc.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam("Visible Tangents") >= 0)
                    instance.TangentVisibleLines.ForEach(tvl => { if (tvl.Attribs is not null) tvl.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam("Hidden") >= 0)
                    instance.HiddenLines.ForEach(hl => { if (hl.Attribs is not null) hl.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam("Hidden Tangents") >= 0)
                    instance.TangentHiddenLines.ForEach(thl => { if (thl.Attribs is not null) thl.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam("Silhouette") >= 0)
                    instance.SilhouetteLines.ForEach(sl => { if (sl.Attribs is not null) sl.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam("Reflected Visible") >= 0)
                    instance.ReflectedVisibleLines.ForEach(rv => { if (rv.Attribs is not null) rv.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam("Reflected Hidden") >= 0)
                    instance.ReflectedHiddenLines.ForEach(rh => { if (rh.Attribs is not null) rh.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam(DimensionsLayerName) >= 0)
                    instance.Dimensions.ForEach(g => { if (g.Attribs is not null) g.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam(LeadersLayerName) >= 0)
                    instance.Leaders.ForEach(l => { if (l.Attribs is not null) l.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam(TextLayerName) >= 0)
                    instance.Texts.ForEach(t => { if (t.Attribs is not null) t.Attribs.Transform(xform); });

                if (Params.IndexOfOutputParam(DotsLayerName) >= 0)
                    instance.Dots.ForEach(i => { if (i.Attribs is not null) i.Attribs.Transform(xform); });
            }

            // A missing or invalid target plane leaves every list where it was computed.
            if (instance.TargetPlane is not null)
            {
                if (instance.TargetPlane.Value.IsValid)
                {
                    var xform0 = GetOrientToWorldXYTransform(instance);
                    TransformAllGeometry(xform0);

                    var xform1 = Transform.PlaneToPlane(Plane.WorldXY, instance.TargetPlane.Value);
                    TransformAllGeometry(xform1);
                }
            }
        }

        /// <summary>
        /// Reads the inputs in the order of the inputs array. Missing required data (clipping
        /// plane, object list, projection, lens length or update) gives null, and the iteration
        /// outputs nothing. The clipping plane's path wins over the Name input as the drawing name,
        /// and the name must be non-empty and a valid component name.
        /// </summary>
        protected override Instance GetInstance(IGH_DataAccess DA)
        {
            int paramIndex = 0;

            if (!TryGetData(DA, inputs[paramIndex++].Param.Name, out ModelObject objIn))
                return null;   // data missing - output blank

            TryGetData(DA, inputs[paramIndex++].Param.Name, out string name);

            if (!TryGetDataList(DA, inputs[paramIndex++].Param.Name, out ModelObject[] objects))
                return null;   // data invalid or missing - output blank

            TryGetData(DA, inputs[paramIndex++].Param.Name, out ModelLayer rootLayer);

            TryGetData(DA, inputs[paramIndex++].Param.Name, out ClippingDrawingSettings settings);

            if (!TryGetData(DA, inputs[paramIndex++].Param.Name, out ProjectionType? projection))
                return null;   // data missing - output blank

            if (!TryGetData(DA, inputs[paramIndex++].Param.Name, out double? lensLength))
                return null;   // data missing - output blank

            TryGetData(DA, inputs[paramIndex++].Param.Name, out Point3d? refPoint);

            TryGetData(DA, inputs[paramIndex++].Param.Name, out GH_Plane targetPlane);

            if (!TryGetData(DA, inputs[paramIndex++].Param.Name, out bool? update))
                return null;   // data missing - output blank

            // The first input must hold a clipping plane; any other geometry stops the iteration
            // with an error.
            if (objIn.Geometry is not GH_ClippingPlane clipPlane)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid clipping plane.");
                return null;
            }
            // For example, a clipping plane with path "Section A" and Name "Plan" gives "Section
            // A", and an unnamed plane falls back to "Plan". The result is trimmed.
            var name2 = objIn.Path.IsDefaultOrEmpty ? name : (string)objIn.Path;
            name = name2 ?? string.Empty;
            name = name.Trim();
            if (string.IsNullOrEmpty(name))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a name to the clipping plane or use the 'Name' input to create a new clipped drawing.");
                return null;
            }

            if (!ModelComponent.IsValidComponentName(name))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid drawing name.");
                return null;
            }

            // Out-of-range integers are rejected. For example, 7 fails the Enum.IsDefined check
            // and reports an error.
            if (projection.HasValue
                && !Enum.IsDefined(typeof(ProjectionType), projection))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{(int)projection.Value}' is not a valid projection type value");
                return null;
            }

            // Without an Update value, the update state comes from whether the custom button is
            // pressed, and otherwise stays null, which ComputeInstance treats as no update.
            var instance = new Instance(settings)
            {
                Sectioner = objIn,
                ClipPlane = clipPlane,
                BlockName = name,
                Objects = objects,
                RootLayer = rootLayer,
                ProjectionType = projection ?? ProjectionType.Parallel,
                LensLength = lensLength ?? 50.0,
                ReferencePoint = refPoint,
                TargetPlane = targetPlane?.Value,
                Update = update ?? ((Attributes as CustomAttributes).Pressed ? true : (bool?)null),
            };

            return instance;
        }

        /// <summary>
        /// Does the work only when Update is true. The order matters: sections fill the cut set
        /// used by the hidden-line pass, the label needs all geometry, the block copies everything
        /// including the label, and reorientation comes last.
        /// </summary>
        protected override void ComputeInstance(Instance instance)
        {
            if (instance?.Update == true)
            {
                // Each top-level object is its own owner, with no transform and no parents.
                foreach (var obj in instance.Objects)
                    ComputeSectionDrawing(obj, instance.Sectioner, Transform.Identity, instance, CancelToken, obj, null);

                ComputeMake2DDrawing(instance.Objects, instance.Sectioner, instance, CancelToken);
                ComputeAnnotations(instance, CancelToken);
                ComputeLabel(instance);

                if (Params.IndexOfOutputParam(_Drawing_) >= 0)
                    instance.BlockInstance = CreateBlockInstance(instance);

                ReorientDrawingParts(instance);
            }
        }

        /// <summary>
        /// Writes the block instance to the first output; a null instance writes nothing, and an
        /// instance that was not updated writes a null block.
        /// </summary>
        protected override void SetInstance(IGH_DataAccess DA, Instance instance)
        {
            if (instance is not null)
            {
                int paramIndex = 0;
                TrySetData(DA, outputs[paramIndex++].Param.Name, () => instance.BlockInstance);
            }
        }

        /// <summary>
        /// Replaces the default attributes with ones showing an Update button, whose pressed state
        /// GetInstance reads.
        /// </summary>
        public override void CreateAttributes()
        {
            m_attributes = new CustomAttributes(this);
        }

        /// <summary>
        /// State for one iteration: the inputs GetInstance resolved and the output lists the passes
        /// fill, all combined into the block by CreateBlockInstance.
        /// </summary>
        public class Instance
        {
            public ModelObject Sectioner;
            public ModelObject Label { get; set; }
            public GH_ClippingPlane ClipPlane;
            /// <summary>
            /// The private setter keeps Settings as the copy with defaults filled in by the
            /// constructor.
            /// </summary>
            public ClippingDrawingSettings Settings { get; private set; }
            public ModelObject[] Objects;
            public string BlockName = string.Empty;
            public ModelLayer RootLayer;
            public ProjectionType ProjectionType;
            public double LensLength;
            public Point3d? ReferencePoint;
            public Plane? TargetPlane;
            public bool? Update;
            public ModelObject BlockInstance;

            /// <summary>
            /// Objects whose section found curves or points, compared by reference; written by
            /// ComputeSectionDrawing and read by the hidden-line pass.
            /// </summary>
            public HashSet<object> CutObjectsSet { get; } = new HashSet<object>(ReferenceEqualityComparer.Instance);
            public List<ModelObject> Points { get; } = new List<ModelObject>();
            public List<ModelObject> Curves { get; } = new List<ModelObject>();
            public List<ModelObject> Hatches { get; } = new List<ModelObject>();
            public List<ModelObject> Surfaces { get; } = new List<ModelObject>();
            public List<ModelObject> VisibleLines { get; } = new List<ModelObject>();
            public List<ModelObject> VisibleNotCutLines { get; } = new List<ModelObject>();
            public List<ModelObject> TangentVisibleLines { get; } = new List<ModelObject>();
            public List<ModelObject> HiddenLines { get; } = new List<ModelObject>();
            public List<ModelObject> TangentHiddenLines { get; } = new List<ModelObject>();
            public List<ModelObject> SilhouetteLines { get; } = new List<ModelObject>();
            public List<ModelObject> ReflectedVisibleLines { get; } = new List<ModelObject>();
            public List<ModelObject> ReflectedHiddenLines { get; } = new List<ModelObject>();
            public List<ModelObject> Dimensions { get; } = new List<ModelObject>();
            public List<ModelObject> Leaders { get; } = new List<ModelObject>();
            public List<ModelObject> Texts { get; } = new List<ModelObject>();
            public List<ModelObject> Dots { get; } = new List<ModelObject>();
            /// <summary>
            /// The viewport of the last pass that recorded one; ComputeMake2DDrawing resets it
            /// first.
            /// </summary>
            public ViewportInfo View { get; set; } = new ViewportInfo();

            public Instance(ClippingDrawingSettings settings = null)
            {
                // The settings are copied with ToAttributes, so filling defaults does not change
                // the input. Hatches, TextDot labels and Output attributes are on by default,
                // section surfaces are off, and every background and annotation flag is on.
                var defaults = settings?.ToAttributes() ?? new ClippingDrawingSettings.Attributes();

                defaults.SectionHatch = defaults.SectionHatch ?? true;
                defaults.LabelStyle = defaults.LabelStyle ?? SectionLabelStyle.TextDot;
                defaults.AttributesSource = defaults.AttributesSource ?? ClippingDrawingSettings.AttributeSource.Output;
                defaults.SectionSurface = defaults.SectionSurface ?? false;

                defaults.Background = defaults.Background ?? true;
                defaults.Tangents = defaults.Tangents ?? true;
                defaults.Hidden = defaults.Hidden ?? true;
                defaults.Silhouette = defaults.Silhouette ?? true;

                defaults.Annotations = defaults.Annotations ?? true;
                defaults.Dimensions = defaults.Dimensions ?? true;
                defaults.Leaders = defaults.Leaders ?? true;
                defaults.Text = defaults.Text ?? true;
                defaults.Dots = defaults.Dots ?? true;

                Settings = defaults;
            }

            /// <summary>
            /// Union of the valid boxes of every collected object, label included; it stays
            /// BoundingBox.Empty when nothing was collected.
            /// </summary>
            public BoundingBox GetBoundingBox()
            {
                var bbox = BoundingBox.Empty;

                foreach (var obj in AllObjects())
                {
                    var bboxObj = obj.GetBoundingBox(Transform.Identity);
                    if (bboxObj.IsValid)
                        bbox.Union(bboxObj);
                }

                return bbox;
            }

            public System.Collections.Generic.IEnumerable<ModelObject> AllObjects()
            {
                // Lists are yielded in this fixed order and the label last, so block members keep
                // a stable order between runs.
                var lists = new[] { Points, Curves, Hatches, Surfaces,
                    VisibleLines, VisibleNotCutLines, TangentVisibleLines, HiddenLines,
                    TangentHiddenLines, SilhouetteLines, ReflectedVisibleLines,
                    ReflectedHiddenLines, Dimensions, Leaders, Texts, Dots };

                foreach (var list in lists)
                    foreach (var item in list)
                        yield return item;

                if (Label is not null)
                    yield return Label;
            }
        }

        // Compares by reference, so per-object state (owner, cut set, parents) keys on
        // object identity.
        private sealed class ReferenceEqualityComparer : IEqualityComparer<object>
        {
            /// <summary>
            /// Shared comparer for the cut set and the tag dictionaries.
            /// </summary>
            public static readonly ReferenceEqualityComparer Instance = new ReferenceEqualityComparer();
            public bool Equals(object x, object y) => ReferenceEquals(x, y);
            /// <summary>
            /// RuntimeHelpers.GetHashCode ignores any overridden GetHashCode, matching the
            /// reference comparison in Equals.
            /// </summary>
            public int GetHashCode(object obj) => System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj);
        }

        /// <summary>
        /// Adds a button labelled "Update" to the component; it is shown only while no input named
        /// Update exists.
        /// </summary>
        private class CustomAttributes : ExpireButtonAttributes
        {
            public CustomAttributes(ZuiComponent owner) : base(owner)
            {
            }

            protected override string DisplayText => "Update";

            protected override bool Visible => Owner.Params.IndexOfInputParam("Update") < 0;
        }
    }
}
