/*
 * Previews one geometry item per solve in Rhino viewports, with optional overrides for render
 * material, wire colour, linetype and transform, and also feeds render pipelines and baking.
 * BeforeSolveInstance starts fresh item lists, SolveInstance turns each valid input into a
 * PreviewItem and files it into opaque or transparent wire and mesh lists, and AfterSolveInstance
 * sorts the transparent lists and ties items that reference Rhino objects to shared visibility
 * records. Render and display materials are cached by render hash across solves until ClearData
 * disposes them. While the component sits unlocked in a document, a static PreDrawObject handler
 * hides Rhino's own drawing of referenced objects and records in those shared records which passes
 * the component must draw itself. The draw, render and bake members then read the lists built by
 * the last solve.
 */
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using My.Resources;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using GH_IO.Serialization;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace IOComponents.Rhinoceros.Display
{
    public class Component_CustomPreview : GH_Component, IGH_PreviewObject, IGH_CustomPreviewObject
    {
        /// <summary>
        /// Per-object draw flags. All items referencing the same Rhino object hold the same
        /// instance, so when PreDrawObject flips a flag it turns that pass on or off for every one
        /// of those items at once.
        /// </summary>
        private class ItemVisibility
        {
            public bool DrawWires;

            public bool DrawMeshes;

            /// <summary>
            /// Default record given to every new item. PreDrawObject only writes records taken from
            /// ReferencedItems, which are created separately, so both flags on this instance stay
            /// true.
            /// </summary>
            public static readonly ItemVisibility Visible = new ItemVisibility();

            public ItemVisibility()
            {
                DrawWires = true;
                DrawMeshes = true;
            }
        }

        /// <summary>
        /// One solved input with its resolved overrides. The same instance can sit in a wire list,
        /// a mesh list and _DisplayItems at the same time.
        /// </summary>
        private class PreviewItem
        {
            public IGH_PreviewData Geometry;

            public BoundingBox ClippingBox;

            /// <summary>
            /// Null stands for identity; SolveInstance only stores a value when the input transform
            /// is not identity, which lets the draw methods skip the push and pop.
            /// </summary>
            public Transform? Transform;

            public DisplayPen Pen;

            public ModelRenderMaterial Material;

            public DisplayMaterial DisplayMaterial;

            public RenderMaterial RenderMaterial;

            public ItemVisibility Visibility;

            /// <summary>
            /// Draws the geometry's wires under the item transform. The transform is multiplied
            /// onto the pipeline's current model transform so it composes with any transform
            /// already active, and each push is matched by a pop so the pipeline state is unchanged
            /// afterwards.
            /// </summary>
            public void DrawViewportWires(GH_PreviewWireArgs args)
            {
                if (Transform.HasValue)
                {
                    args.Pipeline.PushModelTransform(args.Pipeline.ModelTransform * Transform.Value);
                }

                Geometry.DrawViewportWires(args);
                if (Transform.HasValue)
                {
                    args.Pipeline.PopModelTransform();
                }
            }


            /// <summary>
            /// Same push, draw and pop sequence as DrawViewportWires, for the shaded pass.
            /// </summary>
            public void DrawViewportMeshes(GH_PreviewMeshArgs args)
            {
                if (Transform.HasValue)
                {
                    args.Pipeline.PushModelTransform(args.Pipeline.ModelTransform * Transform.Value);
                }

                Geometry.DrawViewportMeshes(args);
                if (Transform.HasValue)
                {
                    args.Pipeline.PopModelTransform();
                }
            }
        }

        /// <summary>
        /// Shared empty sentinel. ClearData points all five lists at it; BeforeSolveInstance swaps
        /// in fresh lists before SolveInstance adds anything, so the sentinel is not written to by
        /// a solve.
        /// </summary>
        private static List<PreviewItem> EmptyItemList = new List<PreviewItem>();

        /// <summary>
        /// Change counter. It is bumped on every solve and whenever PreDrawObject changes mesh
        /// visibility, and GetRenderHash mixes it with the instance id so render pipelines can tell
        /// that their geometry is stale.
        /// </summary>
        private int _RenderHash = 0;

        /// <summary>
        /// Every item that has a pen or a display material. The four wire and mesh lists below are
        /// subsets of it.
        /// </summary>
        private List<PreviewItem> _DisplayItems = EmptyItemList;
        private List<PreviewItem> _OpaqueWires = EmptyItemList;
        private List<PreviewItem> _TransparentWires = EmptyItemList;
        private List<PreviewItem> _OpaqueMeshes = EmptyItemList;
        private List<PreviewItem> _TransparentMeshes = EmptyItemList;

        /// <summary>
        /// Material cache keyed by the render hash of the input's render material. Items sharing a
        /// material share one RenderMaterial and DisplayMaterial pair, built once per hash and
        /// disposed in ClearData.
        /// </summary>
        private readonly Dictionary<uint, (RenderMaterial, DisplayMaterial)> _Materials = new Dictionary<uint, (RenderMaterial, DisplayMaterial)>();

        /// <summary>
        /// Transparency at or below this value is treated as opaque.
        /// </summary>
        private const double TransparencyThreshold = RhinoMath.ZeroTolerance;

        /// <summary>
        /// Whether the item should be included when executing a render. If false, it will not display at all while executing a render.
        /// </summary>
        public bool IncludeInRender { get; set; } = true;

        /// <summary>
        /// Set only between BeforeSolveInstance and AfterSolveInstance. During that time it is used
        /// to turn linetypes into display pens.
        /// </summary>
        private RhinoDoc RhinoDocument;

        /// <summary>
        /// Union of the clipping boxes of all display items, each taken after that item's transform
        /// is applied.
        /// </summary>
        private BoundingBox _ClippingBox;

        /// <summary>
        /// Visibility records keyed by the id of the referenced Rhino object. This table is only
        /// emptied by ClearData, so later solves reuse existing records.
        /// </summary>
        private readonly Dictionary<Guid, ItemVisibility> ReferencedItems = new Dictionary<Guid, ItemVisibility>();

        /// <summary>
        /// Optional viewport name Like string to filter output geometry. Example: "Top", "*perspective", etc.
        /// </summary>
        public string ViewportFilter { get; set; } = string.Empty;

        #region overrides
        public Component_CustomPreview()
            : base(
                "Custom Preview (WIP)",
                "Preview",
                "Allows for customized geometry previews",
                "Display",
                "Preview")
        { }

        public override Guid ComponentGuid => new Guid("{1E345F62-692C-4900-9B65-3885863FD9E4}");
        public override GH_Exposure Exposure => GH_Exposure.hidden;

        protected override System.Drawing.Bitmap Icon => Res_ObjectIcons.Obj_CustomPreview_24x24;

        /// <summary>
        /// Only Geometry is required. The other inputs carry persistent defaults: the default
        /// material, black colour, continuous linetype and identity transform. The geometry
        /// parameter's own preview is hidden so the input is not drawn twice.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddGeometryParameter("Geometry", "G", "Geometry to preview", GH_ParamAccess.item);
            pManager.HideParameter(0);
            var material_param = new Param_ModelRenderMaterial();
            material_param.SetPersistentData(ModelRenderMaterial.Default);
            pManager.AddParameter(material_param, "Material", "M", "The material override", GH_ParamAccess.item);
            pManager.AddColourParameter("Colour", "C", "The wire color override", GH_ParamAccess.item, Color.Black);
            var linetype_param = new Param_ModelLinetype();
            linetype_param.SetPersistentData(ModelLinetype.Continuous);
            pManager.AddParameter(linetype_param, "Linetype", "L", "The linetype override", GH_ParamAccess.item);
            var transform_param = new Param_Transform();
            pManager.AddParameter(transform_param, "Transform", "T", "The geometry transform override", GH_ParamAccess.item);
            transform_param.SetPersistentData(Transform.Identity);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {

        }

        /// <summary>
        /// The Has* properties count the raw lists and ignore the visibility flags. The filtered
        /// enumerations below may therefore be empty even when the matching Has* is true.
        /// </summary>
        private bool HasDisplayItems => _DisplayItems.Count > 0;
        private IEnumerable<PreviewItem> DisplayItems => _DisplayItems;
        /// <summary>
        /// Items in _DisplayItems always have a pen or a display material. The colour is taken from
        /// the pen when there is one and otherwise from the material's diffuse colour.
        /// </summary>
        IEnumerable<Grasshopper.Kernel.Components.GH_CustomPreviewItem> IGH_CustomPreviewObject.DisplayItems =>
            _DisplayItems.Select(x => new Grasshopper.Kernel.Components.GH_CustomPreviewItem { Geometry = x.Geometry, Colour = x.Pen?.Color ?? x.DisplayMaterial.Diffuse, Shader = x.DisplayMaterial, RenderMaterial = x.RenderMaterial });

        /// <summary>
        /// Visible wire items, with opaque items before transparent ones; the transparent list is
        /// already sorted back to front by AfterSolveInstance.
        /// </summary>
        private IEnumerable<PreviewItem> WireframeItems => OpaqueWires.Concat(TransparentWires);

        private bool HasOpaqueWires => _OpaqueWires.Count > 0;
        private IEnumerable<PreviewItem> OpaqueWires => _OpaqueWires.Where(x => x.Visibility.DrawWires);

        private bool HasTransparentWires => _TransparentWires.Count > 0;
        private IEnumerable<PreviewItem> TransparentWires => _TransparentWires.Where(x => x.Visibility.DrawWires);

        /// <summary>
        /// Visible shaded items, opaque first and then the sorted transparent ones.
        /// </summary>
        private IEnumerable<PreviewItem> ShadedItems => OpaqueMeshes.Concat(TransparentMeshes);

        private bool HasOpaqueMeshes => _OpaqueMeshes.Count > 0;
        private IEnumerable<PreviewItem> OpaqueMeshes => _OpaqueMeshes.Where(x => x.Visibility.DrawMeshes);

        private bool HasTransparentMeshes => _TransparentMeshes.Count > 0;
        private IEnumerable<PreviewItem> TransparentMeshes => _TransparentMeshes.Where(x => x.Visibility.DrawMeshes);

        /// <summary>
        /// Drops all preview state. Cached materials are disposed here, which is the only place
        /// they are released, and the clipping box returns to empty.
        /// </summary>
        public override void ClearData()
        {
            base.ClearData();
            _DisplayItems = EmptyItemList;
            _OpaqueWires = EmptyItemList;
            _TransparentWires = EmptyItemList;
            _OpaqueMeshes = EmptyItemList;
            _TransparentMeshes = EmptyItemList;

            foreach (var (material, displayMaterial) in _Materials.Values)
            {
                material?.Dispose();
                displayMaterial?.Dispose();
            }
            _Materials.Clear();

            _ClippingBox = BoundingBox.Empty;
            ReferencedItems.Clear();
        }

        /// <summary>
        /// Starts a solve with new lists so each solve rebuilds its preview from scratch. It bumps
        /// the render hash and asks Rhino to recompute object bounds so the new clipping box is
        /// taken into account.
        /// </summary>
        protected override void BeforeSolveInstance()
        {
            base.BeforeSolveInstance();
            RhinoDocument = OnPingDocument()?.RhinoDocument;

            _DisplayItems = new List<PreviewItem>();
            _OpaqueWires = new List<PreviewItem>();
            _TransparentWires = new List<PreviewItem>();
            _OpaqueMeshes = new List<PreviewItem>();
            _TransparentMeshes = new List<PreviewItem>();
            _ClippingBox = BoundingBox.Empty;

            _RenderHash++;
            RhinoDocument?.Objects.InvalidateBoundingBox();
        }

        /// <summary>
        /// Runs once per geometry item. An item only reaches the draw lists if it ends up with a
        /// pen, a display material or both.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {

            // get the data

            IGH_GeometricGoo geometry = null;
            // Missing geometry ends the iteration silently. The other inputs are optional and
            // remain null when absent.
            if (!DA.GetData(0, ref geometry))
                return;

            ModelRenderMaterial material = null;
            DA.GetData(1, ref material);
            GH_Colour colour = null;
            DA.GetData(2, ref colour);
            ModelLinetype linetype = null;
            DA.GetData(3, ref linetype);
            GH_Transform tx = null;
            DA.GetData(4, ref tx);
            // A missing transform falls back to identity.
            var t = tx != null ? tx.Value : Transform.Identity;

            if (!geometry.IsValid)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Some input geometry is not valid");
                return;
            }

            if (!t.IsValid)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Some geometry transform is not valid");
                return;
            }

            if (geometry is IGH_PreviewData preview_data)
            {
                // support for render materials
                var render_material = material?.AsRenderMaterial();
                // A render hash of 0 means there is no usable render material. In that case
                // cached_materials keeps its default of two nulls, so the item gets no shading and
                // can only appear as wires.
                var render_hash = render_material?.RenderHash ?? 0;
                (RenderMaterial, DisplayMaterial) cached_materials = default;
                // A cache miss builds both materials once and stores them. For example, ten items
                // with the same material build one pair on the first item and reuse it for the
                // other nine.
                if (render_hash != 0 && !_Materials.TryGetValue(render_hash, out cached_materials))
                {
                    cached_materials.Item1 = material.ToRenderMaterial();
                    cached_materials.Item2 = new DisplayMaterial(
                        cached_materials.Item1.ToMaterial(Rhino.Render.RenderTexture.TextureGeneration.Allow));
                    _Materials.Add(render_hash, cached_materials);
                }

                var item = new PreviewItem
                {
                    Geometry = preview_data,
                    ClippingBox = preview_data.ClippingBox,
                    Transform = t.IsIdentity ? (Transform?)null : t,
                    Pen = linetype?.ToDisplayPen(RhinoDocument),
                    Material = material,
                    DisplayMaterial = cached_materials.Item2,
                    RenderMaterial = cached_materials.Item1,
                    Visibility = ItemVisibility.Visible,
                };


                // colour override
                if (item.Pen != null)
                {
                    // A zero-thickness pen draws nothing, so it is dropped. The colour is then not
                    // applied, and the item gets no wires.
                    if (item.Pen.Thickness == 0)
                        item.Pen = null;
                    else if (colour != null)
                        item.Pen.Color = colour.Value;
                }
                else
                {
                    // With no linetype pen, a visible colour (alpha above 0) creates a default pen
                    // in that colour.
                    if (colour != null && colour.Value.A != 0)
                        item.Pen = new DisplayPen { Color = colour.Value };
                }

                // add wires
                if (item.Pen != null)
                {
                    // Converts alpha to transparency. Alpha 255 gives 1 - 1 = 0, which counts as
                    // opaque. Alpha 254 gives about 0.0039, which is above the threshold and
                    // counts as transparent.
                    if (1.0 - item.Pen.Color.A / 255.0 <= TransparencyThreshold)
                        _OpaqueWires.Add(item);
                    else
                        _TransparentWires.Add(item);
                }

                // add gooey bits
                if (item.Transform.HasValue)
                    item.ClippingBox.Transform(item.Transform.Value);

                // Shading needs geometry that can draw meshes with a material, and a material
                // resolved from the cache.
                if (item.Geometry is IGH_RenderAwareData && item.DisplayMaterial != null)
                {
                    if (item.DisplayMaterial.Transparency <= TransparencyThreshold)
                        _OpaqueMeshes.Add(item);
                    else
                        _TransparentMeshes.Add(item);
                }

                // An item with neither a pen nor a display material is not stored at all, so its
                // geometry is not previewed.
                if (item.Pen != null || item.DisplayMaterial != null)
                {
                    _DisplayItems.Add(item);
                    _ClippingBox.Union(item.ClippingBox);
                }
            }
            else
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, geometry.TypeName + " does not support previews");
        }

        /// <summary>
        /// Sorts transparent items in place, once per solve, so the draw methods can walk them in
        /// order. Pen transparency is weighted 64 times more than lightness. For example, alpha 191
        /// gives 64 * 64 / 255 ≈ 16.06, so the key is (16.06 + L) / 64.
        /// </summary>
        protected override void AfterSolveInstance()
        {
            // sorting rules from DisplayPipelineSortingOptions.RealtimeDisplayModeSorting
            _TransparentWires =
                _TransparentWires.OrderBy(x => (64.0 * (255 - x.Pen.Color.A) / 255.0 + new Color4f(x.Pen.Color).L) / 64.0)
                                 .ThenBy(x => x.Pen.Color.GetBrightness())
                                 .ThenBy(x => x.Pen.Color.ToArgb()).ToList();

            // The same transparency-then-lightness key is used for meshes. Ties are ordered by
            // render hash, which keeps items sharing a material next to each other.
            _TransparentMeshes =
                _TransparentMeshes.OrderBy(x => (64.0 * x.DisplayMaterial.Transparency + new Color4f(x.DisplayMaterial.Diffuse).L) / 64.0)
                                  .ThenBy(x => x.RenderMaterial.RenderHash).ToList();

            // Links items drawn in place from referenced Rhino objects to the shared visibility
            // record for that object, creating the record on first use.
            foreach (var item in DisplayItems)
            {
                // Transformed items are not linked. They keep the always-visible default, and
                // because they are not registered they do not cause PreDrawObject to hide the
                // original object.
                if (!(item.Transform.HasValue) && (item.Geometry as IGH_GeometricGoo)?.IsReferencedGeometry == true)
                {
                    var referenced_geometry = item.Geometry as IGH_GeometricGoo;

                    if (!ReferencedItems.TryGetValue(referenced_geometry.ReferenceID, out ItemVisibility item_visibility))
                        ReferencedItems[referenced_geometry.ReferenceID] = item_visibility = new ItemVisibility();

                    item.Visibility = item_visibility;
                }
            }


            // The document is only needed while building pens, so the reference is cleared once
            // the solve ends.
            RhinoDocument = null;
            base.AfterSolveInstance();
        }

        /// <summary>
        /// Locking detaches the PreDrawObject handler so a locked component stops hiding Rhino
        /// objects; unlocking attaches it again.
        /// </summary>
        public override bool Locked
        {
            get => base.Locked;
            set
            {
                // Leaves the handlers alone when the lock state is not actually changing.
                if (base.Locked == value) return;

                base.Locked = value;
                if (Locked) DisableEventHandlers();
                else EnableEventHandlers();
            }
        }

        public override void AddedToDocument(GH_Document document)
        {
            base.AddedToDocument(document);
            EnableEventHandlers();
        }

        public override void RemovedFromDocument(GH_Document document)
        {
            DisableEventHandlers();
            base.RemovedFromDocument(document);
        }

        /// <summary>
        /// Keeps the handler in step with the document. It is detached when the document closes,
        /// unloads or locks, and attached when it opens, loads or unlocks. Other context changes
        /// leave it as it is.
        /// </summary>
        public override void DocumentContextChanged(GH_Document document, GH_DocumentContext context)
        {
            switch (context)
            {
                case GH_DocumentContext.Unloaded:
                case GH_DocumentContext.Close:
                case GH_DocumentContext.Lock:

                    DisableEventHandlers();
                    break;

                case GH_DocumentContext.Loaded:
                case GH_DocumentContext.Open:
                case GH_DocumentContext.Unlock:

                    EnableEventHandlers();
                    break;

                default:

                    break;
            }
        }

        /// <summary>
        /// Does nothing while locked, so the handler is never attached to a locked component.
        /// </summary>
        protected void EnableEventHandlers()
        {
            if (Locked) return;
            AddEventHandlers();
        }

        protected void DisableEventHandlers()
        {
            RemoveEventHandlers();
        }

        /// <summary>
        /// The handler is removed first so that repeated enables never subscribe it twice to the
        /// static event, which would run PreDrawObject twice per object.
        /// </summary>
        protected virtual void AddEventHandlers()
        {
            RemoveEventHandlers();
            DisplayPipeline.PreDrawObject += PreDrawObject;
        }

        protected virtual void RemoveEventHandlers()
        {
            DisplayPipeline.PreDrawObject -= PreDrawObject;
        }

        /// <summary>
        /// Called for every Rhino object drawn in every pipeline. After a series of cheap guards,
        /// it suppresses Rhino's drawing of objects this component previews in place. In the
        /// finally block, the pass's flag on the shared record is set to the inverse of
        /// args.DrawObject: the component draws that pass only when Rhino does not. Returns before
        /// the try block leave the record untouched.
        /// </summary>
        private void PreDrawObject(object sender, DrawObjectEventArgs args)
        {
            if (Hidden)
                return;

            if (!HasDisplayItems)
                return;

            var display = args.Display;

            var drawing_wires = display.DrawingWires;
            var drawing_surfaces = display.DrawingSurfaces;

            if (!drawing_wires && !drawing_surfaces)
                return;

            if (!IsVisible(args.Display))
                return;

            var doc = OnPingDocument();

            if(doc != null)
            {
                // When the document previews only selected components, an unselected component
                // neither hides nor replaces anything.
                if (doc.PreviewFilter == GH_PreviewFilter.Selected && !Attributes.Selected)
                    return;

                // Picks the current pass; Shaded wins when both wires and surfaces are being
                // drawn.
                var preview_mode = GH_PreviewMode.Disabled;

                if (drawing_wires)
                    preview_mode = GH_PreviewMode.Wireframe;

                if (drawing_surfaces)
                    preview_mode = GH_PreviewMode.Shaded;

                if (preview_mode == GH_PreviewMode.Disabled)
                    return;

                // Uses the enum order of GH_PreviewMode. If the document's preview level is below
                // this pass, for example Wireframe during a shaded pass, Rhino keeps drawing the
                // object.
                if (doc.PreviewMode < preview_mode)
                    return;
            }

            var active_top_level_object = display.ActiveTopLevelObject;
            if (active_top_level_object is null)
                return;
            if (display.DrawingWires && active_top_level_object.IsSelected(true) != 0)//if any subobjects are selected, allow everything to be visible so somebody can properly see which subobjects are selected
                return;
            // Only objects registered by AfterSolveInstance are affected. All other objects draw
            // normally.
            if(!ReferencedItems.TryGetValue(active_top_level_object.Id, out ItemVisibility item_visibility))
                return;

            try
            {
                // Objects in a visual analysis mode and picture frames in the shaded pass keep
                // Rhino's own drawing. Returning here leaves DrawObject as it was, so the finally
                // block turns the component's copy off for this pass.
                if (active_top_level_object.InVisualAnalysisMode())
                    return;

                if (active_top_level_object.IsPictureFrame && drawing_surfaces)
                    return;

                // Hides Rhino's object so that only the component's override is seen.
                args.DrawObject = false;
            }
            finally
            {
                if (drawing_wires)
                {
                    if (item_visibility.DrawWires != !args.DrawObject)
                        item_visibility.DrawWires = !args.DrawObject;
                }
                else if (drawing_surfaces)
                {
                    if (item_visibility.DrawMeshes != !args.DrawObject)
                    {
                        item_visibility.DrawMeshes = !args.DrawObject;
                        _RenderHash++;//used to check if display meshes need updating when they are being used...
                    }
                }
            }
        }
        #endregion


        /// <summary>
        /// Bounds from the last solve, used by Grasshopper and by the draw entry points for
        /// culling.
        /// </summary>
        public override BoundingBox ClippingBox => _ClippingBox;

        /// <summary>
        /// A pipeline counts only if it is capturing a view or draws into a viewport that belongs
        /// to a view, and if the viewport's name passes ViewportFilter.
        /// </summary>
        private bool IsVisible(DisplayPipeline pipeline)
        {
            var viewport = pipeline.Viewport;
            return (pipeline.IsInViewCapture || (viewport != null && viewport.ParentView != null)) && IsVisibleInViewport(viewport.Name);
        }

        /// <summary>
        /// A null name never matches. An empty filter or "*" matches every name, and any other
        /// value is used as a Like pattern, for example "*perspective".
        /// </summary>
        private bool IsVisibleInViewport(string name)
        {
            if (name == null)
                return false;

            if (string.IsNullOrEmpty(ViewportFilter) || ViewportFilter == "*")
                return true;

            return Utility.LikeOperator(name, ViewportFilter);
        }

        /// <summary>
        /// Grasshopper's wire entry point. It culls by viewport filter and by the whole clipping
        /// box before any per-item work, then draws with back set to true.
        /// </summary>
        void IGH_PreviewObject.DrawViewportWires(IGH_PreviewArgs args)
        {
            if (!IsVisible(args.Display))
                return;

            if (!args.Viewport.IsVisible(ClippingBox))
                return;

            DrawViewportWires(args, true);
        }

        /// <summary>
        /// back is true for Grasshopper's wire pass and false for the redraw after meshes. When
        /// selected, every visible wire item is drawn in the selected style. When unselected,
        /// nothing is drawn under a realtime display mode, box mode draws each item's clipping box
        /// in its pen colour, and otherwise items are drawn with their own pens.
        /// </summary>
        public void DrawViewportWires(IGH_PreviewArgs args, bool back)
        {
            if (!HasOpaqueWires && !HasTransparentWires)
                return;

            var display = args.Display;
            var viewport = args.Viewport;

            if (Attributes.Selected)
            {
                var arg_selected_wires = new GH_PreviewWireArgs(args, true, true);

                foreach (PreviewItem l in WireframeItems)
                {
                    if (viewport.IsVisible(l.ClippingBox))
                        l.DrawViewportWires(arg_selected_wires);
                }
            }
            else
            {
                // support for Realtime display mode
                // on calloff, only the clipping box is drawn
                if (display.DisplayPipelineAttributes.RealtimeDisplayId != Guid.Empty) return;

                if (GH_Document.DrawInBoxMode(display))
                {
                    foreach (var l in WireframeItems)
                    {
                        if (l.Pen != null && viewport.IsVisible(l.ClippingBox))
                            display.DrawBox(l.ClippingBox, l.Pen.Color, args.DefaultCurveThickness);
                    }
                }
                else
                {
                    var arg_hidden_wires = new GH_PreviewWireArgs(args, false, true);

                    foreach (var l in WireframeItems)
                    {
                        // Pens with alpha 0 or 1 are treated as invisible and skipped.
                        if (l.Pen != null && l.Pen.Color.A > 1)
                        {
                            // In the pass after meshes, fully opaque wires were already drawn in
                            // the back pass, so only translucent wires are redrawn over the
                            // shading.
                            if (!back && (l.Pen.Color.A == 255)) continue;

                            if (viewport.IsVisible(l.ClippingBox))
                            {
                                // Translucent wires in the back pass do not write depth, so they
                                // cannot hide geometry drawn after them; the matching pop follows
                                // the draw.
                                if (back && l.Pen.Color.A < 255)
                                    display.PushDepthWriting(false);

                                // One args object is reused across items, so every pen slot is
                                // overwritten for each item. This makes curves, surfaces, SubD
                                // edges and meshes all use the item's pen.
                                arg_hidden_wires.DefaultPen.Color = l.Pen.Color;

                                arg_hidden_wires.CurvePen = l.Pen;
                                arg_hidden_wires.SurfacePen = l.Pen;
                                arg_hidden_wires.SubDBoundaryPen = l.Pen;
                                arg_hidden_wires.SubDSmoothPen = l.Pen;
                                arg_hidden_wires.SubDCreasePen = l.Pen;
                                arg_hidden_wires.SubDNonManifoldPen = l.Pen;
                                arg_hidden_wires.MeshPen = l.Pen;

                                l.DrawViewportWires(arg_hidden_wires);

                                // Flushes this item's drawing before the depth-writing state is
                                // restored below.
                                display.Flush();

                                if (back && l.Pen.Color.A < 255)
                                    display.PopDepthWriting();
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Grasshopper's shaded entry point, with the same viewport filter and overall clipping box
        /// culling as the wire entry point.
        /// </summary>
        void IGH_PreviewObject.DrawViewportMeshes(IGH_PreviewArgs args)
        {
            if (!IsVisible(args.Display))
                return;

            if (!args.Viewport.IsVisible(ClippingBox))
                return;

            DrawViewportMeshes(args);
        }

        /// <summary>
        /// When selected, all visible shaded items are drawn in the selected style without a
        /// material override. Otherwise, outside box mode, opaque meshes are drawn first, then
        /// transparent meshes in three passes, and finally translucent wires are redrawn on top. In
        /// render viewports, the opaque meshes are left to AppendRenderGeometry.
        /// </summary>
        public override void DrawViewportMeshes(IGH_PreviewArgs args)
        {
            if (!HasOpaqueMeshes && !HasTransparentMeshes)
                return;

            var display = args.Display;
            var viewport = args.Viewport;

            if (Attributes.Selected)
            {
                var arg_selected_mesh = new GH_PreviewMeshArgs(args, true, false, null);

                foreach (var item in ShadedItems)
                    if (viewport.IsVisible(item.ClippingBox))
                        item.DrawViewportMeshes(arg_selected_mesh);
            }
            else if (!GH_Document.DrawInBoxMode(display))
            {
                var is_render_viewport = GH_Document.IsRenderMeshPipelineViewport(display);

                if (!is_render_viewport && HasOpaqueMeshes)
                {

                    var arg_opaque_meshes = new GH_PreviewMeshArgs(args, false, false, null);

                    foreach (var item in OpaqueMeshes)
                    {
                        if (item.DisplayMaterial != null && viewport.IsVisible(item.ClippingBox))
                        {
                            arg_opaque_meshes.Material = item.DisplayMaterial;
                            item.DrawViewportMeshes(arg_opaque_meshes);
                        }
                    }
                }

                if (HasTransparentMeshes)
                {
                    // The pipeline setting is a percentage, so 50 becomes 0.5. In render
                    // viewports, transparent items at or below that value are skipped by all three
                    // passes; elsewhere only items at or below TransparencyThreshold are skipped.
                    var transparency_tolerance = display.DisplayPipelineAttributes.ShadowTransparencyTolerance / 100.0;

                    // support for transparent ghosts (ported from Vector)
                    try
                    {
                        // First pass: back faces with their materials and no depth writes, so far
                        // surfaces show through nearer translucent ones.
                        display.PushCullFaceMode(CullFaceMode.DrawBackFaces);
                        try
                        {
                            display.PushDepthWriting(false);

                            var arg_back_faces = new GH_PreviewMeshArgs(args, false, false, null);

                            foreach (var item in TransparentMeshes)
                            {
                                if (item.DisplayMaterial != null)
                                {
                                    if (item.DisplayMaterial.Transparency <= (is_render_viewport ? transparency_tolerance : TransparencyThreshold))
                                        continue;

                                    if (viewport.IsVisible(item.ClippingBox))
                                    {
                                        arg_back_faces.Material = item.DisplayMaterial;
                                        item.DrawViewportMeshes(arg_back_faces);
                                    }
                                }
                            }
                        }
                        finally
                        {
                            display.Flush();
                            display.PopDepthWriting();
                        }

                        try
                        {
                            // Second pass: back faces again with colour writing off and depth
                            // writing on. This only fills depth so the front-face pass is
                            // depth-tested against the back surfaces. The material is not set
                            // because nothing is coloured.
                            display.PushDepthWriting(true);
                            display.EnableColorWriting(false);

                            var arg_back_faces = new GH_PreviewMeshArgs(args, false, false, null);

                            foreach (var item in TransparentMeshes)
                            {
                                if (item.DisplayMaterial != null)
                                {
                                    if (item.DisplayMaterial.Transparency <= (is_render_viewport ? transparency_tolerance : TransparencyThreshold))
                                        continue;

                                    if (viewport.IsVisible(item.ClippingBox))
                                    {
                                        item.DrawViewportMeshes(arg_back_faces);
                                    }
                                }
                            }
                        }
                        finally
                        {
                            display.Flush();
                            display.EnableColorWriting(true);
                            display.PopDepthWriting();
                        }
                    }
                    finally
                    {
                        display.PopCullFaceMode();
                    }
                    try
                    {
                        // Third pass: front faces with their materials, drawn over the back faces.
                        display.PushCullFaceMode(CullFaceMode.DrawFrontFaces);

                        var arg_front_faces = new GH_PreviewMeshArgs(args, false, false, null);

                        foreach (var item in TransparentMeshes)
                        {
                            if (item.DisplayMaterial != null)
                            {
                                if (item.DisplayMaterial.Transparency <= (is_render_viewport ? transparency_tolerance : TransparencyThreshold))
                                    continue;

                                if (viewport.IsVisible(item.ClippingBox))
                                {
                                    arg_front_faces.Material = item.DisplayMaterial;
                                    item.DrawViewportMeshes(arg_front_faces);
                                }
                            }

                        }
                    }
                    finally
                    {
                        display.Flush();
                        display.PopCullFaceMode();
                    }

                }
            }

            // back set to false, so only translucent wires are drawn again, after the shading.
            DrawViewportWires(args, false);
            display.Flush();
        }

        /// <summary>
        /// Render preview needs an unlocked component with a valid clipping box, which requires at
        /// least one item.
        /// </summary>
        bool IGH_CustomPreviewObject.IsRenderPreviewCapable => !Locked && ClippingBox.IsValid;

        /// <summary>
        /// 0 signals that there is nothing to render. Otherwise the value changes with every solve
        /// and every mesh-visibility change, and differs between component instances through the
        /// InstanceGuid hash.
        /// </summary>
        int IGH_CustomPreviewObject.GetRenderHash()
        {
            if (!HasDisplayItems)
                return 0;

            return _RenderHash ^ InstanceGuid.GetHashCode();
        }

        /// <summary>
        /// Flags accumulate and any Hidden condition wins. These conditions are: locked, hidden,
        /// excluded from render while no pipeline attributes are given or a realtime display mode
        /// is active, a pipeline that is not a render-mesh viewport, or a viewport name rejected by
        /// ViewportFilter.
        /// </summary>
        GH_RenderFlags IGH_CustomPreviewObject.GetRenderFlags(GH_RenderContext context)
        {
            var flags = GH_RenderFlags.None;

            if (Locked)
                flags |= GH_RenderFlags.Hidden;

            if (Hidden)
                flags |= GH_RenderFlags.Hidden;

            if (Attributes.Selected)
                flags |= GH_RenderFlags.Selected;

            var display = context.DisplayAttributes;

            // Don't show base wires during rendering if IncludeInRender is false.

            if (!IncludeInRender && (display == null || display.RealtimeDisplayId != Guid.Empty))
                flags |= GH_RenderFlags.Hidden;

            if (!GH_Document.IsRenderMeshPipelineViewport(display))
                flags |= GH_RenderFlags.Hidden;

            if (!IsVisibleInViewport(context.ViewportName))
                flags |= GH_RenderFlags.Hidden;


            return flags;
        }

        /// <summary>
        /// Wraps the render pipeline in render args and appends the same geometry as
        /// AppendRenderGeometry.
        /// </summary>
        void IGH_CustomPreviewObject.Render(GH_RenderPipeline pipeline)
        {
            AppendRenderGeometry(new GH_RenderArgs(pipeline));
        }

        /// <summary>
        /// Uses the same render-exclusion test as GetRenderFlags, then appends geometry only for
        /// render-mesh viewports whose name passes ViewportFilter.
        /// </summary>
        void IGH_CustomPreviewObject.AppendCustomGeometry(GH_RenderArgs args)
        {
            if (!IncludeInRender && (args.PipelineAttributes == null || args.PipelineAttributes.RealtimeDisplayId != Guid.Empty))
                return;

            if (GH_Document.IsRenderMeshPipelineViewport(args.PipelineAttributes) && IsVisibleInViewport(args.ViewportName))
                AppendRenderGeometry(args);
        }

        /// <summary>
        /// Appends each visible shaded item that has a render material and render-aware geometry.
        /// Each item's transform is pushed around its own append so items do not affect each other.
        /// </summary>
        public override void AppendRenderGeometry(GH_RenderArgs args)
        {
            if (!HasDisplayItems)
                return;

            foreach (var item in ShadedItems)
            {
                if (item.RenderMaterial != null)
                {
                    if (item.Geometry is IGH_RenderAwareData renderer)
                    {
                        if (item.Transform.HasValue)
                            args.PushModelTransform(args.ModelTransform * item.Transform.Value);

                        renderer.AppendRenderGeometry(args, item.RenderMaterial);

                        if (item.Transform.HasValue)
                            args.PopModelTransform();
                    }
                }
            }
        }

        public override bool IsBakeCapable => HasDisplayItems;

        /// <summary>
        /// Object types whose display uses a render material; on other types the material override
        /// is not baked.
        /// </summary>
        private bool ShowsMaterial(ObjectType type)
        {
            switch (type)
            {
                case ObjectType.Mesh:
                case ObjectType.Extrusion:
                case ObjectType.Brep:
                case ObjectType.SubD:
                case ObjectType.InstanceReference:
                    return true;

                default:
                    return false;
            }
        }

        /// <summary>
        /// Bakes every display item whose geometry can bake itself, then applies the item's
        /// material, colour and linetype overrides to the new object's attributes. Every successful
        /// bake id is added to objectIds, whether or not any override was applied.
        /// </summary>
        public override void BakeGeometry(RhinoDoc doc, ObjectAttributes attributes, List<Guid> objectIds)
        {
            // modify |= this constant simply sets modify whenever an override is applied.
            const bool modifications_succeeded = true;

            if (!HasDisplayItems)
                return;

            if (attributes == null)
                attributes = doc.CreateDefaultAttributes();

            // Context passed to the material's PushReference when the material is copied into the
            // Rhino document.
            var context = PushContentContext.Bake.Content(doc, attributes);

            foreach (var item in DisplayItems)
            {
                if (item.Geometry is IGH_BakeAwareData baker)
                {
                    // A per-item copy of the attributes keeps one item's overrides from carrying
                    // over to the next item.
                    using (var attr = attributes.Duplicate())
                    {
                        if (baker.BakeGeometry(doc, attr, out var guid) && guid != Guid.Empty)
                        {
                            var modify = false;

                            if (item.Material != null)
                            {
                                if (ShowsMaterial(doc.Objects.Find(guid)?.ObjectType ?? ObjectType.None))
                                {
                                    // Uses the Grasshopper document's preview meshing settings so
                                    // the baked object meshes like the preview.
                                    attr.CustomMeshingParameters = OnPingDocument()?.PreviewCurrentMeshParameters;

                                    using (var material = new Rhino.DocObjects.Material())
                                    {
                                        // The material is added to the document table and assigned
                                        // only when PushReference reports success.
                                        if (item.Material.PushReference(context, material))
                                        {
                                            attr.MaterialSource = ObjectMaterialSource.MaterialFromObject;
                                            attr.MaterialIndex = doc.Materials.Add(material);

                                            modify |= modifications_succeeded;
                                        }
                                    }
                                }
                            }

                            if (item.Pen != null)
                            {
                                attr.ColorSource = ObjectColorSource.ColorFromObject;
                                attr.ObjectColor = item.Pen.Color;

                                modify |= modifications_succeeded;
                            }

                            // The pen's thickness and dash pattern are baked as a custom linetype
                            // named "Custom", with its width given in no unit system.
                            if (item.Pen != null)
                            {
                                attr.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject;

                                using (var linetype = new Linetype
                                {
                                    Name = "Custom",
                                    Width = item.Pen.Thickness,
                                    WidthUnits = UnitSystem.None
                                })
                                {
                                    linetype.SetSegments(item.Pen.PatternAsArray().Select(x => (double)x));
                                    attr.SetCustomLinetype(linetype);
                                }

                                modify |= modifications_succeeded;
                            }

                            // Attributes are written back only when an override changed them.
                            if (modify)
                                doc.Objects.ModifyAttributes(guid, attr, true);

                            objectIds.Add(guid);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Adds a "Render" toggle, checked while IncludeInRender is set and placed after the
        /// "Preview" item, and a text box for editing ViewportFilter.
        /// </summary>
        protected override void AppendAdditionalComponentMenuItems(ToolStripDropDown menu)
        {
            Menu_MoveItem(Menu_AppendItem(menu, "Render", RenderClick, true, IncludeInRender), true, new[] { "Preview" });


            Menu_AppendItem(menu, "Viewport Filter");
            Menu_AppendTextItem(menu, ViewportFilter, ViewportFilterKeyDown, null, false);
            
        }

        /// <summary>
        /// The undo record is taken before the toggle, so undo restores the previous value.
        /// </summary>
        private void RenderClick(object sender, EventArgs e)
        {
            RecordUndoEvent(IncludeInRender ? "Render Exclusion" : "Render Inclusion");
            IncludeInRender = !IncludeInRender;
        }

        /// <summary>
        /// Commits only on Return and only when the text changed. The new filter is also shown as
        /// the component message, and all canvases and viewports are redrawn.
        /// </summary>
        private void ViewportFilterKeyDown(GH_MenuTextBox sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                if (ViewportFilter != sender.Text)
                {
                    RecordUndoEvent("Filter: " + sender.Text);
                    ViewportFilter = sender.Text;
                    Message = sender.Text;
                    Attributes.ExpireLayout();
                    Instances.RedrawAll();
                }
            }
        }

        /// <summary>
        /// Saves both settings under fixed keys before the base state; Read looks up the same keys.
        /// </summary>
        public override bool Write(GH_IWriter writer)
        {
            writer.SetString("ViewportFilter", ViewportFilter);
            writer.SetBoolean("IncludeInRender", IncludeInRender);
            return base.Write(writer);
        }

        /// <summary>
        /// Missing keys fall back to an empty filter and IncludeInRender set to true. The message
        /// is restored from the filter so the canvas shows it after loading.
        /// </summary>
        public override bool Read(GH_IReader reader)
        {
            ViewportFilter = string.Empty;
            if (reader.ItemExists("ViewportFilter"))
            {
                ViewportFilter = reader.GetString("ViewportFilter");
            }
            Message = ViewportFilter;

            IncludeInRender = true;
            if(reader.ItemExists("IncludeInRender"))
            {
                IncludeInRender = reader.GetBoolean("IncludeInRender");
            }

            return base.Read(reader);
        }
    }
}
