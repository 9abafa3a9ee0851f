/*
 * Base display conduit that draws preview breps, supplied by a subclass through GetPreviewBreps,
 * in the pre-draw, post-draw and transparent passes of every viewport showing the constructed
 * document. Shaded drawing and wires are split across those passes depending on transparency,
 * shadow prepass and technical display modes. In technical modes without an active analysis,
 * PreDrawObjects only marks the viewport in a pending set, and the transparent-objects handler
 * later draws the shading. Zebra, emap, curvature and draft-angle flags are taken from the input
 * objects and from analysis-mode events, and they switch shading to analysis previews. Display
 * materials are cached per document, and Dispose releases them and detaches the static event
 * handlers.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Commands.Preview
{
    internal abstract class BrepPreviewConduit : DisplayConduit, System.IDisposable
    {
        private RhinoDoc _document;
        /// <summary>
        /// Analysis flags. Every use pairs them with the document's per-mode suppression query, so
        /// a flag alone never switches drawing.
        /// </summary>
        private bool Zebra { get; set; }
        private bool Emap { get; set; }
        private bool Curvature { get; set; }
        private bool DraftAngle { get; set; }

        /// <summary>
        /// True when at least one flagged mode is not suppressed for this document. PreDrawObjects
        /// uses it to decide whether technical-mode shading can be deferred.
        /// </summary>
        private bool ShowsAnalysis
        {
            get
            {
                var serial = _document.RuntimeSerialNumber;
                return
                    Zebra && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetZebraDisplaySuppressed(serial) ||
                    Emap && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetEmapDisplaySuppressed(serial) ||
                    Curvature && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetCurvatureDisplaySuppressed(serial) ||
                    DraftAngle && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetDraftAngleDisplaySuppressed(serial);
            }
        }

        /// <summary>
        /// Starts empty and grows in the constructor with the geometry boxes of the inputs.
        /// CalculateBoundingBox reports it so the view includes the preview.
        /// </summary>
        private BoundingBox _bbox = BoundingBox.Empty;

        // Viewports awaiting a PostDrawObjects shaded pass (see PreDrawObjects for why).
        private readonly HashSet<System.Guid> _technicalShadedPending = new HashSet<System.Guid>();

        // Per-document material cache: display material per (display mode, source, object color).
        // The whole cache is disposed with the conduit.
        private readonly Dictionary<uint, Dictionary<MaterialsKey, DisplayMaterial>> _docMaterials = new Dictionary<uint, Dictionary<MaterialsKey, DisplayMaterial>>();

        /// <summary>
        /// A null doc throws. Null ObjRefs, and refs whose Object() is null, are skipped. The two
        /// static events stay subscribed until Dispose is called.
        /// </summary>
        public BrepPreviewConduit(RhinoDoc doc, params ObjRef[] input)
        {
            _document = doc ?? throw new System.ArgumentNullException("doc");

            RhinoObject.AnalysisModeChanged += OnAnalysisModeChanged;
            DisplayPipeline.PreDrawTransparentObjects += OnPreDrawTransparentObjects;

            foreach (var objRef in input)
            {
                var cmdObj = objRef?.Object();
                if (cmdObj == null)
                    continue;
                _bbox.Union(cmdObj.Geometry.GetBoundingBox(false));
                if (cmdObj.InVisualAnalysisMode())
                {
                    foreach (var mode in cmdObj.GetActiveVisualAnalysisModes())
                    {
                        // Each iteration reassigns all four flags, so only the mode seen last
                        // stays set. For example, modes zebra then curvature leave Curvature true
                        // and Zebra false. A later object in analysis mode likewise replaces an
                        // earlier one's flags.
                        Zebra = mode.Id == VisualAnalysisMode.RhinoZebraStripeAnalysisModeId;
                        Emap = mode.Id == VisualAnalysisMode.RhinoEmapAnalysisModeId;
                        Curvature = mode.Id == VisualAnalysisMode.RhinoCurvatureColorAnalyisModeId;
                        DraftAngle = mode.Id == VisualAnalysisMode.RhinoDraftAngleAnalysisModeId;
                    }
                }
            }
        }

        /// <summary>
        /// Called anew in every pass that draws, so it may run several times per frame and
        /// viewport. The lists it returns must be ready for any of those passes.
        /// </summary>
        protected abstract void GetPreviewBreps(DrawEventArgs e, out List<PreviewBreps> breps);

        #region Overrides

        /// <summary>
        /// Documents are matched by runtime serial number, so events from other open documents are
        /// ignored.
        /// </summary>
        private bool DrawsIn(DrawEventArgs e)
        {
            return Enabled && e.Viewport != null && e.RhinoDoc != null && e.RhinoDoc.RuntimeSerialNumber == _document.RuntimeSerialNumber;
        }

        /// <summary>
        /// Lists that pass this check are shaded in PostDrawObjects with depth writing off instead
        /// of in PreDrawObjects. It needs a material with transparency above 0, shading on, no
        /// x-ray, and transparency not disabled.
        /// </summary>
        private static bool DrawsTransparent(DrawEventArgs e, PreviewBreps list)
        {
            var attr = e.Display.DisplayPipelineAttributes;
            return list.Material != null
                && list.Material.Transparency > 0d && attr.ShadingEnabled
                && !attr.XrayAllObjects && !attr.DisableTransparency;
        }

        /// <summary>
        /// The event is static and fires for every pipeline, so DrawsIn filters it. Shadow
        /// prepasses draw nothing here.
        /// </summary>
        private void OnPreDrawTransparentObjects(object sender, DrawEventArgs e)
        {
            if (!DrawsIn(e) || e.Display.IsShadowPrepass)
                return;

            GetPreviewBreps(e, out var breps);

            if (e.Viewport.DisplayMode.IsTechnical)
            {
                // Remove succeeds only when PreDrawObjects deferred this viewport, so the deferred
                // shading is drawn once and the mark is cleared for the next frame.
                if (_technicalShadedPending.Remove(e.Viewport.Id))
                {
                    foreach (var list in breps)
                        DrawPreviewBrepShaded(list.Breps, e, list.Material, list.WireColor, inTechnicalObjectPass: true);
                }
                // In technical modes, wires of all lists are drawn in this pass, whether or not
                // shading was deferred.
                foreach (var list in breps)
                    DrawPreviewBrepWires(list.Breps, e, list.WireColor, list.WireDensity);
            }
            else
            {
                // Outside technical modes, only wires of transparent lists are drawn here.
                // PostDrawObjects draws the opaque lists' wires and the transparent shading.
                foreach (var list in breps.Where(list => DrawsTransparent(e, list)).ToList())
                    DrawPreviewBrepWires(list.Breps, e, list.WireColor, list.WireDensity);
            }
        }

        /// <summary>
        /// Technical viewports are skipped entirely here, because the transparent-objects handler
        /// draws their wires.
        /// </summary>
        protected sealed override void PostDrawObjects(DrawEventArgs e)
        {
            if (DrawsIn(e) && !e.Viewport.DisplayMode.IsTechnical)
            {
                GetPreviewBreps(e, out var breps);
                foreach (var list in breps.Where(list => !DrawsTransparent(e, list)))
                    DrawPreviewBrepWires(list.Breps, e, list.WireColor, list.WireDensity);

                var transparents = breps.Where(list => DrawsTransparent(e, list)).ToList();
                if (transparents.Count > 0)
                {
                    // Flushing before pushing and after drawing keeps depth writing off for only
                    // the transparent shading. Transparent surfaces then do not hide what is drawn
                    // behind them later.
                    e.Display.Flush();
                    e.Display.PushDepthWriting(false);
                    foreach (var list in transparents)
                        DrawPreviewBrepShaded(list.Breps, e, list.Material, list.WireColor);
                    e.Display.Flush();
                    e.Display.PopDepthWriting();
                }
            }
            base.PostDrawObjects(e);
        }

        /// <summary>
        /// Shading of opaque lists happens here, before scene objects, except in technical modes
        /// without analysis, where it is deferred.
        /// </summary>
        protected sealed override void PreDrawObjects(DrawEventArgs e)
        {
            if (DrawsIn(e))
            {
                var shadowPrepass = e.Display.IsShadowPrepass;
                var technical = e.Viewport.DisplayMode.IsTechnical;
                // In a technical viewport without an active analysis mode, the shaded
                // drawing is deferred to the transparent objects pass of the same
                // viewport, where it is drawn once together with the wires.
                if (technical && !shadowPrepass && !ShowsAnalysis)
                {
                    // HashSet ignores duplicates, so several pre-draw calls for one viewport still
                    // yield a single deferred draw.
                    _technicalShadedPending.Add(e.Viewport.Id);
                }
                else
                {
                    GetPreviewBreps(e, out var breps);
                    foreach (var list in breps)
                    {
                        // In a shadow prepass, or in technical mode with an analysis showing,
                        // every list is shaded, transparent ones included. Otherwise transparent
                        // lists are left to PostDrawObjects.
                        if ((shadowPrepass || technical) || !DrawsTransparent(e, list))
                            DrawPreviewBrepShaded(list.Breps, e, list.Material, list.WireColor);
                    }
                }
            }
            base.PreDrawObjects(e);
        }
        #endregion

        /// <summary>
        /// The handler does not check which object or document raised the change, so any object
        /// toggling one of the four modes sets or clears the matching flag.
        /// </summary>
        private void OnAnalysisModeChanged(object sender, RhinoObjectAnalysisModeChangedEventArgs args)
        {
            var modeId = args.AnalysisModeId;
            if (modeId == VisualAnalysisMode.RhinoZebraStripeAnalysisModeId)
                Zebra = args.Enabled;
            if (modeId == VisualAnalysisMode.RhinoEmapAnalysisModeId)
                Emap = args.Enabled;
            if (modeId == VisualAnalysisMode.RhinoCurvatureColorAnalyisModeId)
                Curvature = args.Enabled;
            if (modeId == VisualAnalysisMode.RhinoDraftAngleAnalysisModeId)
                DraftAngle = args.Enabled;
        }

        protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
        {
            e.IncludeBoundingBox(_bbox);
            base.CalculateBoundingBox(e);
        }

        /// <summary>
        /// Defaults to true. The first flagged, unsuppressed mode, checked in the order zebra,
        /// emap, curvature, draft angle, decides it from that mode's application settings.
        /// </summary>
        internal bool DrawWires
        {
            get
            {
                bool drawWires = true;
                // If the object has an active visual analysis mode, override showing the
                // isocurves/wireframe if the object's mode show them and the mode is active
                var serial = _document.RuntimeSerialNumber;
                if (Zebra && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetZebraDisplaySuppressed(serial))
                    drawWires = ApplicationSettings.ZebraAnalysisSettings.ShowIsoCurves;
                else if (Emap && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetEmapDisplaySuppressed(serial))
                    drawWires = ApplicationSettings.EmapAnalysisSettings.ShowIsoparams;
                else if (Curvature && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetCurvatureDisplaySuppressed(serial))
                    drawWires = ApplicationSettings.CurvatureAnalysisSettings.ShowIsoCurves;
                else if (DraftAngle && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetDraftAngleDisplaySuppressed(serial))
                    drawWires = ApplicationSettings.DraftAngleAnalysisSettings.ShowIsoCurves;

                return drawWires;
            }
        }

        /// <summary>
        /// Wraps the single brep in an array for the collection overload.
        /// </summary>
        internal void DrawPreviewBrepWires(Brep brep, DrawEventArgs e, Color wireColor, int wireDensity = 1)
        {
            DrawPreviewBrepWires(new[] { brep }, e, wireColor, wireDensity);
        }

        /// <summary>
        /// Does nothing in a shadow prepass or without a viewport or document. The depth mode or
        /// z-bias is saved and restored around the loop, so the pipeline is left as found.
        /// </summary>
        internal void DrawPreviewBrepWires(IEnumerable<Brep> breps, DrawEventArgs e, Color wireColor, int wireDensity = 1)
        {
            if (breps == null || e.RhinoDoc == null || e.Viewport == null)
                return;

            if (e.Display.IsShadowPrepass)
                return;

            var displayPipelineAttributes = e.Display.DisplayPipelineAttributes;
            var zebias = e.Display.ZBiasMode;

            var isTechnical = e.Viewport.DisplayMode?.IsTechnical ?? false;
            // With x-ray outside technical modes, wires are forced in front. Otherwise a z-bias
            // toward the camera lifts them above the coincident shaded surface.
            var customDepthMode = !isTechnical && displayPipelineAttributes.XrayAllObjects;
            var origDepthMode = e.Display.DepthMode;
            if (customDepthMode)
                e.Display.DepthMode = DepthMode.AlwaysInFront; //good for wireframe object and it does not disturb technical viewport material
            else
                e.Display.ZBiasMode = ZBiasMode.TowardsCamera; //preferred if technical viewport material is on

            foreach (var brep in breps)
            {
                // DrawWires is read for every brep, and invalid breps are skipped.
                if (!brep.IsValid || !DrawWires)
                    continue;

                // Technical viewports get edge and silhouette drawing instead of isocurve wires.
                if (isTechnical)
                {
                    DrawTechnicalEdges(brep, e, wireColor);
                    continue;
                }

                // These attribute writes are not restored afterwards. The edge color is only
                // overridden when its usage is Normal, and iso colors only when custom iso colors
                // are not in use.
                displayPipelineAttributes.ObjectColor = wireColor;
                if (displayPipelineAttributes.SurfaceEdgeColorUsage == DisplayPipelineAttributes.SurfaceEdgeColorUse.Normal)
                    displayPipelineAttributes.SurfaceEdgeColor = wireColor;
                if (!displayPipelineAttributes.SurfaceIsoColorsUsed)
                    displayPipelineAttributes.SurfaceIsoUColor = displayPipelineAttributes.SurfaceIsoVColor = wireColor;
                e.Display.DrawBrepWires(brep, InternalColors.ON_Color_Unset, wireDensity);
                // Flushing after each brep draws it with the colors just set, before the next brep
                // may set different ones.
                e.Display.Flush();
            }

            if (customDepthMode)
                e.Display.DepthMode = origDepthMode;
            else
                e.Display.ZBiasMode = zebias;
        }

        internal void DrawPreviewBrepShaded(Brep brep, DrawEventArgs e, DisplayMaterial mat, Color wireColor, bool inTechnicalObjectPass = false)
        {
            DrawPreviewBrepShaded(new[] { brep }, e, mat, wireColor, inTechnicalObjectPass);
        }

        /// <summary>
        /// Does nothing without a viewport or document. Invalid breps are skipped. An unsuppressed
        /// analysis mode replaces normal shading for the brep.
        /// </summary>
        internal void DrawPreviewBrepShaded(IEnumerable<Brep> breps, DrawEventArgs e, DisplayMaterial mat, Color wireColor, bool inTechnicalObjectPass = false)
        {
            if (breps == null || e.RhinoDoc == null || e.Viewport == null)
                return;

            var displayPipelineAttributes = e.Display.DisplayPipelineAttributes;

            // Use the viewport's displaymode attributes to determine shading (GH preview sets its own pipeline attributes)
            var displayMode = e.Viewport.DisplayMode;
            var isTechnical = displayMode?.IsTechnical ?? false;
            var shadingEnabled = isTechnical
                ? displayMode.DisplayAttributes.ShadingEnabled
                : displayPipelineAttributes.ShadingEnabled;

            bool shadowPrepass = e.Display.IsShadowPrepass;

            foreach (var brep in breps)
            {
                if (!brep.IsValid)
                    continue;

                // When any face lacks a render mesh, the whole brep is meshed with the document's
                // current meshing parameters, and this changes the passed brep. Meshes are
                // assigned only when their count equals the face count; otherwise the brep is
                // drawn without them.
                bool meshesExist = brep.Faces.All(f => f.GetMesh(MeshType.Render) != null);
                if (!meshesExist)
                {
                    // Create meshes for faces if they don't exist, mainly for solid grips previews
                    var meshes = Mesh.CreateFromBrep(brep, e.RhinoDoc.GetCurrentMeshingParameters());
                    if (meshes != null && meshes.Length == brep.Faces.Count)
                    {
                        for (int i = 0; i < meshes.Length; i++)
                        {
                            brep.Faces[i].SetMesh(MeshType.Render, meshes[i]);
                        }
                    }
                }

                var serial = _document.RuntimeSerialNumber;
                // Analysis previews take precedence in the fixed order zebra, emap, curvature,
                // draft angle. The first match draws and skips all other shading for this brep.
                if (Zebra && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetZebraDisplaySuppressed(serial))
                {
                    var zebraWhite = Color.White;
                    e.Display.DrawZebraPreview(brep, zebraWhite);
                    continue;
                }

                if (Emap && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetEmapDisplaySuppressed(serial))
                {
                    var emapWhite = mat.Diffuse;
                    // Only an exactly black diffuse (0,0,0) is replaced. For example, (0,0,0)
                    // becomes white, while (1,1,1) is kept.
                    if (emapWhite.R == emapWhite.G && emapWhite.G == emapWhite.B && emapWhite.B == 0)
                        emapWhite = Color.White; //use a fixed white instead of a black material color
                    e.Display.DrawEmapPreview(brep, emapWhite);
                    continue;
                }

                if (Curvature && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetCurvatureDisplaySuppressed(serial))
                {
                    e.Display.DrawCurvaturePreview(brep, wireColor);
                    continue;
                }
                if (DraftAngle && !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetDraftAngleDisplaySuppressed(serial))
                {
                    e.Display.DrawDraftAnglePreview(brep, wireColor);
                    continue;
                }

                // Deferred technical shading draws straight away. Otherwise shading or a shadow
                // prepass draws normally, with per-pixel lighting in technical modes. Technical
                // modes with shading off draw depth only. In other cases nothing is drawn.
                if (inTechnicalObjectPass)
                {
                    // Deferred from PreDrawObjects -- just draw.
                    e.Display.DrawBrepShaded(brep, mat);
                }
                else if (shadingEnabled || shadowPrepass)
                {
                    if (isTechnical)
                    {
                        DrawTechnicalShaded(brep, e, mat);
                    }
                    else
                    {
                        e.Display.DrawBrepShaded(brep, mat);
                    }
                }
                else if (isTechnical)
                {
                    // Shading disabled in the technical viewport: draw into the depth
                    // buffer only (no color writes) so the object's edges and silhouettes
                    // still render against it, matching regular objects.
                    e.Display.EnableColorWriting(false);
                    e.Display.DrawBrepShaded(brep, mat);
                    e.Display.EnableColorWriting(true);
                }
            }
        }

        /// <summary>
        /// Draws the shaded preview with per-pixel lighting temporarily enabled in the
        /// display pipeline, so material shine is preserved in technical viewports.
        /// </summary>
        private static void DrawTechnicalShaded(Brep brep, DrawEventArgs e, DisplayMaterial mat)
        {
            e.Display.DisplayPipelineAttributes.NonConstPointer();
            // Saves the current per-pixel lighting value and restores it after the draw, so the
            // pipeline setting is unchanged for later objects.
            bool perPixelLighting = e.Display.DisplayPipelineAttributes.PerPixelLighting;
            e.Display.DisplayPipelineAttributes.PerPixelLighting = true;
            e.Display.DrawBrepShaded(brep, mat);
            e.Display.DisplayPipelineAttributes.PerPixelLighting = perPixelLighting;
        }

        /// <summary>
        /// Draw the edges and silhouettes of a brep as they appear in the built-in technical viewport.
        /// </summary>
        private static void DrawTechnicalEdges(Brep brep, DrawEventArgs e, Color objectColor)
        {
            // Maps technical edge settings onto surface-edge attributes, draws, then restores
            // every changed attribute. It returns early when neither edges nor creases are shown.
            var attr = e.Display.DisplayPipelineAttributes;
            var showNormalEdges = attr.ShowEdges;
            var showCreases = attr.ShowCreases;
            if (!showNormalEdges && !showCreases)
                return;

            // Use the technical edge appearance of the display attributes
            var edgeColor = (attr.EdgeLineUseSingleColor) ? attr.EdgeLineColor : objectColor;
            // Thicknesses are clamped to at least 1. For example, an EdgeThickness of 0 becomes 1.
            // Hidden edge kinds get thickness 0.
            int edgeThickness = System.Math.Max(1, attr.EdgeThickness);
            var drawNormal = showNormalEdges ? edgeThickness : 0;
            var drawCreases = showCreases ? edgeThickness : 0;

            var silhouetteColor = edgeColor;
            var drawSilhouette = drawNormal;
            // The silhouette's own color and thickness win only when its thickness is at least the
            // normal edge thickness. For example, edges 2 and silhouette 1 keep thickness 2 and
            // the edge color. With edges off (0), the silhouette thickness always applies.
            if (attr.ShowSilhouttes)
            {
                int silhouetteThickness = System.Math.Max(1, attr.SilhoutteThickness);
                if (silhouetteThickness >= drawNormal)
                {
                    silhouetteColor = attr.SilhouetteLineUseSingleColor ? attr.SilhouetteLineColor : objectColor;
                    drawSilhouette = silhouetteThickness;
                }
            }

            // Both naked and surface edges would have thickness 0, so nothing would show.
            if (drawSilhouette == 0 && drawCreases == 0)
                return;

            // Use the display pipeline's surface edge display: silhouettes are drawn as
            // "naked edges" and normal edges come out as "surface edges" along with
            // creases, curvature seams and surface isocurves.
            var showSurfaceEdges = attr.ShowSurfaceEdges;
            // Every attribute changed below is captured first, so it can be put back after
            // drawing.
            var showSurfaceNakedEdge = attr.ShowSurfaceNakedEdge;
            var showTangentEdges = attr.ShowTangentEdges;
            var showTangentSeams = attr.ShowTangentSeams;
            var surfaceEdgeThickness = attr.SurfaceEdgeThickness;
            var surfaceNakedEdgeThickness = attr.SurfaceNakedEdgeThickness;
            var surfaceEdgeThicknessUsage = attr.GetSurfaceEdgeThicknessUsage();
            var surfaceNakedEdgeThicknessUsage = attr.GetSurfaceNakedEdgeThicknessUsage();
            var surfaceEdgeColor = attr.SurfaceEdgeColor;
            var surfaceNakedEdgeColor = attr.SurfaceNakedEdgeColor;
            var surfaceNakedEdgeColorUsage = attr.SurfaceNakedEdgeColorUsage;
            var edgeColorReduction = attr.SurfaceEdgeColorReductionPercent;
            var nakedEdgeColorReduction = attr.SurfaceNakedEdgeColorReductionPercent;

            attr.ShowSurfaceEdges = true;
            attr.ShowSurfaceNakedEdge = true;
            // Tangent edges and seams are turned off, and color reduction is set to 0, so edges
            // appear in exactly the picked colors and thicknesses.
            attr.ShowTangentEdges = false;
            attr.ShowTangentSeams = false;
            attr.SurfaceEdgeThickness = drawCreases;
            attr.SetSurfaceEdgeThicknessUsage(DisplayPipelineAttributes.SurfaceThicknessUse.Explicit);
            attr.SurfaceNakedEdgeThickness = drawSilhouette;
            attr.SetSurfaceNakedEdgeThicknessUsage(DisplayPipelineAttributes.SurfaceNakedEdgeThicknessUse.ExplicitNaked);
            attr.SurfaceEdgeColor = edgeColor;
            attr.SurfaceNakedEdgeColor = silhouetteColor;
            attr.SurfaceNakedEdgeColorUsage = DisplayPipelineAttributes.SurfaceNakedEdgeColorUse.Picked;
            attr.SurfaceEdgeColorReductionPercent = 0;
            attr.SurfaceNakedEdgeColorReductionPercent = 0;

            // Flushing and pushing depth testing isolates this draw's depth state from queued
            // geometry and from later drawing.
            e.Display.Flush();
            e.Display.PushDepthTesting(true);
            e.Display.DrawBrepWires(brep, InternalColors.ON_Color_Unset, -1);
            e.Display.Flush();
            e.Display.PopDepthTesting();

            // Restores the captured values in reverse order, leaving the shared pipeline
            // attributes as they were before this brep.
            attr.SurfaceNakedEdgeColorReductionPercent = nakedEdgeColorReduction;
            attr.SurfaceEdgeColorReductionPercent = edgeColorReduction;
            attr.SurfaceNakedEdgeColorUsage = surfaceNakedEdgeColorUsage;
            attr.SurfaceNakedEdgeColor = surfaceNakedEdgeColor;
            attr.SurfaceEdgeColor = surfaceEdgeColor;
            attr.SetSurfaceNakedEdgeThicknessUsage(surfaceNakedEdgeThicknessUsage);
            attr.SurfaceNakedEdgeThickness = surfaceNakedEdgeThickness;
            attr.SetSurfaceEdgeThicknessUsage(surfaceEdgeThicknessUsage);
            attr.SurfaceEdgeThickness = surfaceEdgeThickness;
            attr.ShowTangentSeams = showTangentSeams;
            attr.ShowTangentEdges = showTangentEdges;
            attr.ShowSurfaceNakedEdge = showSurfaceNakedEdge;
            attr.ShowSurfaceEdges = showSurfaceEdges;
        }

        /// <summary>
        /// With a null source, the wire color and the key fall back to the current layer. Returned
        /// materials are owned by the cache and disposed by Dispose, so callers must not dispose
        /// them.
        /// </summary>
        internal void GetMaterialAndColor(RhinoObject source, DrawEventArgs e, out Color wireColor, out DisplayMaterial material)
        {
            var doc = e.RhinoDoc;
            wireColor = source?.Attributes.DrawColor(doc, e.Viewport.Id) ?? doc.Layers.CurrentLayer.Color;

            // ~index keeps layer keys negative for any index of 0 or more. For example, layer 0
            // gives -1 and layer 3 gives -4. A missing display mode uses Guid.Empty.
            var key = new MaterialsKey { Mode = e.Viewport.DisplayMode?.Id ?? System.Guid.Empty, Source = source != null ? (int)source.RuntimeSerialNumber : ~doc.Layers.CurrentLayerIndex, Color = wireColor.ToArgb() };
            if (!_docMaterials.TryGetValue(doc.RuntimeSerialNumber, out var mats))
            {
                mats = new Dictionary<MaterialsKey, DisplayMaterial>();
                _docMaterials.Add(doc.RuntimeSerialNumber, mats);
            }
            if (!mats.TryGetValue(key, out material))
            {
                // When the pipeline returns no material, a plain material from the wire color is
                // cached instead.
                material = e.Display.SetupObjectDisplayMaterial(doc, source, wireColor) ?? new DisplayMaterial(wireColor);
                mats[key] = material;
            }
        }

        /// <summary>
        /// Relies on default struct equality, so two keys match only when mode, source and color
        /// are all equal.
        /// </summary>
        private struct MaterialsKey
        {
            public System.Guid Mode;
            public int Source;
            public int Color;
        }

        /// <summary>
        /// Unsubscribing from the static events lets the conduit stop receiving draws. Disabling it
        /// stops its overrides. Every cached material is then disposed and the cache emptied.
        /// </summary>
        public void Dispose()
        {
            RhinoObject.AnalysisModeChanged -= OnAnalysisModeChanged;
            DisplayPipeline.PreDrawTransparentObjects -= OnPreDrawTransparentObjects;
            Enabled = false;

            foreach (var doc in _docMaterials)
            {
                var docMaterials = doc.Value;
                foreach (var mat in docMaterials)
                {
                    mat.Value.Dispose();
                }
                docMaterials.Clear();
            }
            _docMaterials.Clear();
        }
    }
}
