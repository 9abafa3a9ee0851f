/*
 * Pushes Grasshopper model content (objects, layers, materials, definitions and more) into the
 * active Rhino document and tracks what it wrote, so later solutions can redefine, keep or delete
 * it. BeforeSolveInstance resolves a tracking authority from the output parameter and turns off
 * view redraw. SolveInstance pairs each content item with a bake flag and pushes it under a
 * tracking id built from that authority and the branch index. Each pushed id is recorded as kept
 * alive. AfterSolveInstance restores redraw, and at the end of the Grasshopper solution a static
 * handler deletes tracked content that was not kept alive and refreshes Rhino history.
 */
using Grasshopper;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using static System.Environment;
using ModelComponent = Rhino.DocObjects.ModelComponent;

namespace IOComponents.ModelAttributes.Components {
    public class Component_Bake : ZuiComponent {

        #region constructors
        public Component_Bake() : base("Bake Content", "Bake", "Updates active Rhino model with the input content.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory) {
        }
        #endregion

        #region ZuiComponent
        /// <summary>
        /// Content is the binding list input. Bake is a list of nullable flags; when that input is
        /// absent, SolveInstance uses the button's pressed state as a single flag instead.
        /// </summary>
        private static readonly ParamDefinition[] inputs = {
            new ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelContent()
            {
                Name = "Content",
                NickName = "C",
                Description = "Content to bake",
                Optional = true,
                Access = GH_ParamAccess.list,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean()
            {
                Name = "Bake",
                NickName = "Bk",
                Description =
                    "Bake behaviour:" + NewLine + NewLine +
                    "\u2022 Null → Nothing" + NewLine +
                    "\u2022 True → Bake transient content to document" + NewLine +
                    "\u2022 False → Unbake transient content from document",
                Access = GH_ParamAccess.list,
                Optional = true,
            }, ParamRelevance.Secondary),
        };
        private static readonly ParamDefinition[] outputs = {
            new ParamDefinition(new Grasshopper.Rhinoceros.Params.Param_ModelContent()
            {
                Name = "Content",
                NickName = "C",
                Description = "Baked content",
                Access = GH_ParamAccess.list,
            }, ParamRelevance.Binding),
        };
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;
        protected override Bitmap Icon => Instances.BakeIcon24;
        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{1FAE4C7A-D84A-4F04-8400-179E13193381}");
        public override bool IsBakeCapable => false;
        /// <summary>
        /// CustomAttributes supplies the button whose Pressed state is read by IsActive and by
        /// SolveInstance.
        /// </summary>
        public override void CreateAttributes() => m_attributes = new CustomAttributes(this);
        /// <summary>
        /// The first output parameter is both the key for the tracking authority and the source
        /// passed to each push, so the output order matters here.
        /// </summary>
        private IGH_Param Source => Params.Output[0];
        #endregion

        #region (de)serialization
        /// <summary>
        /// Persisted as an int under "Mode" by the menu handlers and read back in AddedToDocument;
        /// TrackingMode's numeric values therefore have to stay stable.
        /// </summary>
        private TrackingMode Mode { get; set; } = TrackingMode.Update;
        /// <summary>
        /// Only read back from stored values in this class and applied only when a Bake flag is
        /// true; a null flag pushes with Find alone.
        /// </summary>
        private PushContentPermissions Permissions { get; set; } = PushContentPermissions.Find | PushContentPermissions.Add | PushContentPermissions.Modify;
        public override void AddedToDocument(GH_Document document) {
            base.AddedToDocument(document);
            // Read after the base call, so a stored value replaces the default; when no value is
            // stored, the same default as the property initializer is used.
            Mode = (TrackingMode) GetValue("Mode", (int) TrackingMode.Update);
            Permissions = (PushContentPermissions) GetValue("Permissions", (int) (PushContentPermissions.Find | PushContentPermissions.Add | PushContentPermissions.Modify));
        }
        public override void RemovedFromDocument(GH_Document document) => base.RemovedFromDocument(document);
        #endregion

        #region solving tracking content
        /// <summary>
        /// Native Rhino entry point called from SolutionEnd with a document's runtime serial number
        /// to update history descendants after content changed.
        /// </summary>
        [DllImport("rhcommon_c", EntryPoint = "RHC_RhHistoryUpdateDescendants", CallingConvention = CallingConvention.Cdecl)]
        private static extern void HistoryUpdateDescendants(uint docSerialNumber);

        /// <summary>
        /// Returns false while Rhino is undoing or redoing, so nothing is pushed during a replay.
        /// Otherwise it returns true when the button is pressed, or when a Bake input exists and
        /// holds any data.
        /// </summary>
        private bool IsActive(RhinoDoc document) {
            if (document.UndoActive == true) { return false; }
            if (document.RedoActive == true) { return false; }
            if ((Attributes as CustomAttributes).Pressed) { return true; }
            int index = Params.IndexOfInputParam("Bake");
            return index >= 0 && !Params.Input[index].VolatileData.IsEmpty;
        }
        /// <summary>
        /// Colon-joined authority GUIDs for this solution, or null when none was found. It is the
        /// key into the tracked branches and, with "*" appended, the pattern passed to
        /// ModelContentTracking.IsTrackedBy.
        /// </summary>
        private string _AuthorityId;
        /// <summary>
        /// The document and its RedrawEnabled value saved in BeforeSolveInstance, so
        /// AfterSolveInstance can restore exactly that value.
        /// </summary>
        private (RhinoDoc Document, bool Redraw)? Redraw;
        /// <summary>
        /// Points to this component only between BeforeSolveInstance and AfterSolveInstance, and
        /// only when an authority was found.
        /// </summary>
        public static IGH_ActiveObject ActiveBacker { get; private set; }
        protected override void BeforeSolveInstance() {
            base.BeforeSolveInstance();
            GH_Document document = OnPingDocument();
            // Without an authority, _AuthorityId stays null, CurrentContent returns null and no
            // redraw state is saved.
            if (document != null && ModelContentTracking.TryGetAuthority(document, Source, out IList<Guid> authority)) {
                _AuthorityId = string.Join(":", authority);
                ActiveBacker = this;
                RhinoDoc doc = Instances.ActiveRhinoDoc;
                if (doc != null) {
                    // The previous value is stored before redraw is disabled, so a document that
                    // already had redraw off stays off afterwards.
                    Redraw = (doc, doc.Views.RedrawEnabled);
                    doc.Views.RedrawEnabled = false;
                }
            } else {
                _AuthorityId = null;
            }
        }
        /// <summary>
        /// Reads content and flags, and only touches the document when IsActive holds. When
        /// inactive, contentList stays null and the input is passed to the output unchanged.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA) {
            int iIndex = 0;
            RhinoDoc doc = Instances.ActiveRhinoDoc;
            try {
                // If the content input cannot be read, the method returns without assigning any
                // output.
                if (!TryGetDataList(DA, inputs[iIndex++].Param.Name, out IGH_ModelContent[] input)) { return; }
                // Without a Bake input, the flags become a one-element array holding the button
                // state, so every content item shares that value and it is never null in this
                // case.
                if (!GetDataList(DA, inputs[iIndex++].Param.Name, out bool? [] bake)) { bake = new bool? [] { (Attributes as CustomAttributes).Pressed }; }
                if (input == null) { input = new IGH_ModelContent[0]; }
                if (bake == null) { return; }

                IList<IGH_ModelContent> contentList = null;
                IList<IGH_ModelContent> bakedList = null;
                if (IsActive(doc)) {
                    // The branch index is RunCount - 1, so each SolveInstance call addresses its
                    // own slice of tracked content. When CurrentContent returns null, every stream
                    // in the branch is empty.
                    ContentBranch contentBranch = new ContentBranch(CurrentContent(doc), _AuthorityId, RunCount - 1);
                    // Output lists are only built for outputs that actually exist by these names;
                    // the lookup for "Baked" returns a negative index when no such output is
                    // present.
                    contentList = Params.IndexOfOutputParam("Content") >= 0 ? new List<IGH_ModelContent>() : null;
                    bakedList = Params.IndexOfOutputParam("Baked") >= 0 ? new List<IGH_ModelContent>() : null;
                    // Loop over all content to bake
                    if (input.Length != 0) {
                        // Check if any view has shading enabled to compute meshing parameters accordingly
                        MeshingParameters meshingParameters = doc.Views.GetStandardRhinoViews().Any(x => x.DisplayPipeline.DisplayPipelineAttributes.ShadingEnabled) ? doc.GetCurrentMeshingParameters() : null;
                        // Each content item is paired with a bake flag; Push false skips the push
                        // below but still advances the positional counter and passes the content
                        // through.
                        foreach ((IGH_ModelContent Content, bool? Push) in input.ZipOrLast(bake, (Content, Push) => (Content, Push))) {
                            IGH_ModelContent targetContent = Content, pulledContent = null;
                            ContentType type = GetContentType(targetContent);
                            if (type != ContentType.None) {
                                // When updating, determine which content can be used to redefine an existing object
                                IList replaceList = contentBranch?.ContentStream[(int) type];
                                // Content that already has a ContentId is not matched by position
                                // and gets int.MaxValue, which is never below a list count. Other
                                // content takes the next slot for its type and advances the
                                // counter. Example: with 5 tracked objects and 3 new ones, slots
                                // 0, 1 and 2 are used and the counter ends at 3.
                                int replaceIndex = contentBranch == null || targetContent.ContentId != null ? int.MaxValue : contentBranch.ContentIndex[(int) type]++;
                                if (Push == null || Push == true) {
                                    // Find out if the object can be replaced without evolving it
                                    Guid replaceId = replaceList != null && type == ContentType.Objects && replaceIndex < replaceList.Count ? (replaceList[replaceIndex] as RhinoObject).Id : Guid.Empty;
                                    // When pushing, do not enforce the permissions
                                    PushContentContext pushContext = ((PushContentContext) (Push == true ? Permissions : PushContentPermissions.Find)).
                                                                        Content(Source, Mode == TrackingMode.Update ? contentBranch.TrakingId : null, doc, null,
                                                                            new ObjectAttributes() { ObjectId = Mode == TrackingMode.Update ? replaceId : Guid.Empty });
                                    // Create new objects
                                    if (targetContent.PushContent(pushContext, out string contentId)) {
                                        // Indicate that the output item should not be cleared at the end of the solver instance
                                        if (targetContent.ContentId == null) { KeepAliveContent(doc, Guid.Parse(contentId)); }
                                        // Update the content to reflect its new context
                                        targetContent = targetContent.PullContent(pushContext.Target, contentId);
                                        // When baking objects, compute render meshes right away
                                        if (Push == true && type == ContentType.Objects && meshingParameters != null) {
                                            // Render meshes are built only on an explicit true
                                            // flag, for objects, and only when at least one
                                            // standard view is shaded (meshingParameters is
                                            // non-null).
                                            doc.Objects.Find(Guid.Parse(contentId)).CreateMeshes(MeshType.Render, meshingParameters, false);
                                        }
                                    } else if (Push == true) {
                                        // The message includes the mode in lower case, the
                                        // content, the target path and the current output count as
                                        // the item position.
                                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Failed to {Mode.ToString().ToLower()} {targetContent.ToString()} at {DA.ParameterTargetPath(0)} ({contentList.Count})");
                                    }
                                }
                            }
                            // Add content from line item
                            contentList?.Add(targetContent);
                            // Add bake result from step item
                            bakedList?.Add(pulledContent);
                        }
                    }
                    // When the final input is null, prune content that was not produced again.
                    if (bake.LastOrDefault() == null) { contentBranch.TrimStreams(); }
                }
                // Assign output content.
                int oIndex = 0;
                // When inactive, contentList is null and the input list is returned as the output.
                TrySetDataList(DA, outputs[oIndex++].Param.Name, () => contentList ?? input);
            } catch (Exception x) {
                // Any exception ends this iteration with an error message and no output
                // assignment.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, x.Message);
            }
        }
        /// <summary>
        /// Restores redraw only when BeforeSolveInstance saved a state, then clears the saved state
        /// and ActiveBacker.
        /// </summary>
        protected override void AfterSolveInstance() {
            if (Redraw != null) {
                Redraw.Value.Document.Views.RedrawEnabled = Redraw.Value.Redraw;
                Redraw = null;
            }
            ActiveBacker = null;
            base.AfterSolveInstance();
        }
        /// <summary>
        /// Runs once per collection cycle: it unsubscribes itself, and CurrentContent subscribes it
        /// again the next time _Content is rebuilt.
        /// </summary>
        private static void SolutionEnd(object sender, GH_SolutionEventArgs e) {
            (sender as GH_Document).SolutionEnd -= SolutionEnd;
            // The keys are copied first because PurgeContent sets _Content to null. History is
            // then updated for every document that is not undoing or redoing.
            RhinoDoc[] documents = _Content.Keys.ToArray();
            PurgeContent();
            foreach (RhinoDoc doc in documents) {
                if (!doc.UndoActive && !doc.RedoActive) {
                    HistoryUpdateDescendants(doc.RuntimeSerialNumber);
                }
            }
        }
        #endregion

        #region tracking content
        /// <summary>
        /// Static state shared by all instances. For each Rhino document it maps an authority id to
        /// a used flag and per-type sorted lists keyed by branch index. It also holds the set of
        /// ids kept alive during the current solution.
        /// </summary>
        private static Dictionary<RhinoDoc, (Dictionary<string, (bool, SortedList<int, IList>[])> branches, HashSet<Guid> actives)> _Content;
        /// <summary>
        /// Builds _Content lazily on the first call after a purge and collects a document's tracked
        /// content once. It marks the requested branch as used so that only branches touched this
        /// solution are purged. It returns null when there is no authority or no matching branch.
        /// </summary>
        private SortedList<int, IList>[] CurrentContent(RhinoDoc doc) {
            if (_Content == null) {
                OnPingDocument().SolutionEnd += SolutionEnd;
                _Content = new Dictionary<RhinoDoc, (Dictionary<string, (bool, SortedList<int, IList>[])> branches, HashSet<Guid> actives)>();
            }
            if (!_Content.TryGetValue(doc, out var data)) {
                _Content.Add(doc, data = (ModelContentTracking.CollectTrackedContent(doc), new HashSet<Guid>()));
            }
            if (_AuthorityId == null || !data.branches.TryGetValue(_AuthorityId, out var content)) {
                return null;
            }
            if (content.Item1 == false) {
                // The tuple is a value copy, so the changed flag has to be written back into the
                // dictionary to take effect.
                content.Item1 = true;
                data.branches[_AuthorityId] = content;
            }
            return content.Item2;
        }
        /// <summary>
        /// Assumes CurrentContent has already created the entry for this document earlier in the
        /// same solve; SolveInstance calls it only after building a ContentBranch.
        /// </summary>
        public void KeepAliveContent(RhinoDoc document, Guid contentId) => _Content[document].actives.Add(contentId);
        /// <summary>
        /// Purges the used branches of each document; the finally block resets _Content even if a
        /// deletion throws, so the next solution collects fresh state.
        /// </summary>
        private static void PurgeContent() {
            try {
                foreach (var entry in _Content) {
                    PurgeContent(entry.Key, entry.Value.branches.Values.Where(x => x.Item1).Select(x => x.Item2), entry.Value.actives);
                }
            } finally {
                _Content = null;
            }
        }
        /// <summary>
        /// Deletes tracked content in a fixed order: objects, instance definitions, dimension
        /// styles, layers, linetypes, hatch patterns, materials, render materials, environments,
        /// textures, views and page layouts. Materials freed by earlier steps are collected so the
        /// material step can also consider them.
        /// </summary>
        public static void PurgeContent(RhinoDoc Document, IEnumerable<SortedList<int, IList>[]> data, HashSet<Guid> active) {
            // Skips anything already deleted, referenced from another file, or kept alive during
            // this solution.
            bool IsPurgeable(ModelComponent component) => !component.IsDeleted && !component.IsReference && !active.Contains(component.Id);
            // Render content is removed only when nothing uses it, it is not a reference, and it
            // was not kept alive.
            bool IsUnusedRenderContent(RenderContent renderContent) => renderContent.UseCount() <= 0 && !renderContent.IsReference() && !active.Contains(renderContent.Id);

            List<Material> materials = new List<Material>();
            // Objects
            foreach (SortedList<int, IList>[] content in data) {
                // Flattens the tracked lists of every branch index, skips disposed entries, and
                // finds each object again by id in the document before filtering.
                IEnumerable<RhinoObject> objects = content[1].Values.SelectMany(x => x.OfType<RhinoObject>()).
                                                    Select(x => x.Disposed ? null : Document.Objects.Find(x.Id)).
                                                    Where(x => x != null && IsPurgeable(x) && x.IsDeletable && !x.IsInstanceDefinitionGeometry);
                foreach (RhinoObject rhinoObject in objects) {
                    int materialIndex = rhinoObject.Attributes.MaterialIndex;
                    // A material index is recorded only when the deletion succeeded and the object
                    // had a material assigned (index 0 or higher).
                    if (Document.Objects.Delete(rhinoObject, true, true) && materialIndex >= 0) {
                        materials.Add(Document.Materials[materialIndex]);
                    }
                }
            }
            // Instance definitions
            foreach (SortedList<int, IList>[] content in data) {
                // Tracked definitions are ordered by ascending UseCount before deletion.
                IOrderedEnumerable<InstanceDefinition> definitions = content[2].Values.SelectMany(x => x.OfType<InstanceDefinition>()).Where(IsPurgeable).OrderBy(x => x.UseCount());
                // Materials used by the definitions' geometry are collected before the definitions
                // are deleted.
                materials.AddRange(definitions.SelectMany(x => x.GetObjects()).Select(x => Document.Materials[x.Attributes.MaterialIndex]).Where(x => x != null && x.Index >= 0));
                foreach (InstanceDefinition definition in definitions) {
                    Document.InstanceDefinitions.Delete(definition.Index, false, true);
                }
            }
            // Dimension styles
            foreach (SortedList<int, IList>[] content in data) {
                foreach (DimensionStyle style in content[3].Values.SelectMany(x => x.OfType<DimensionStyle>()).Where(IsPurgeable)) {
                    // Dimension styles are deleted one index at a time.
                    Document.DimStyles.Delete(style.Index, true);
                }
            }
            // Layers, deleting leaf layers until none is left
            foreach (SortedList<int, IList>[] content in data) {
                Layer[] layers = content[4].Values.SelectMany(x => x.OfType<Layer>()).Where(IsPurgeable).ToArray();
                // Each pass deletes only layers without children. Parents become leaves once their
                // children are gone, so the loop repeats until a pass deletes nothing. Example: a
                // tracked layer A with tracked child B loses B in pass 1 and A in pass 2, and pass
                // 3 deletes 0 and stops.
                while (Document.Layers.Delete(layers.Where(x => !x.IsDeleted && x.GetChildren() == null).Select(x => x.Index), true) > 0) {
                }
                // Render materials of the layers that were actually deleted join the material
                // candidates.
                materials.AddRange(layers.Where(x => x.IsDeleted).Select(x => Document.Materials[x.RenderMaterialIndex]).Where(x => x != null && x.Index >= 0));
            }
            // Linetypes
            foreach (SortedList<int, IList>[] content in data) {
                // All purgeable tracked linetypes are deleted in one call.
                Document.Linetypes.Delete(content[5].Values.SelectMany(x => x.OfType<Linetype>()).Where(IsPurgeable).Select(x => x.Index), true);
            }
            // Hatch patterns
            foreach (SortedList<int, IList>[] content in data) {
                foreach (HatchPattern pattern in content[6].Values.SelectMany(x => x.OfType<HatchPattern>()).Where(IsPurgeable)) {
                    Document.HatchPatterns.Delete(pattern.Index, true);
                }
            }
            // Materials
            foreach (SortedList<int, IList>[] content in data) {
                // Tracked materials and collected ones are merged. Used materials are skipped, and
                // Distinct keeps each index from being deleted twice.
                foreach (int index in content[7].Values.SelectMany(x => x.OfType<Material>()).Concat(materials).Where(x => IsPurgeable(x) && !(x.UseCount > 0)).Select(x => x.Index).Distinct()) {
                    Document.Materials.DeleteAt(index);
                }
            }
            // Render materials
            foreach (SortedList<int, IList>[] content in data) {
                // Render materials are ordered by ascending use count and filtered through
                // IsUnusedRenderContent.
                foreach (RenderMaterial material in content[8].Values.SelectMany(x => x.OfType<RenderMaterial>()).OrderBy(x => x.UseCount()).Where(IsUnusedRenderContent)) {
                    Document.RenderMaterials.Remove(material);
                }
            }
            // Render environments
            foreach (SortedList<int, IList>[] content in data) {
                foreach (RenderEnvironment environment in content[9].Values.SelectMany(x => x.OfType<RenderEnvironment>()).OrderBy(x => x.UseCount()).Where(IsUnusedRenderContent)) {
                    Document.RenderEnvironments.Remove(environment);
                }
            }
            // Render textures
            foreach (SortedList<int, IList>[] content in data) {
                foreach (RenderTexture texture in content[10].Values.SelectMany(x => x.OfType<RenderTexture>()).OrderBy(x => x.UseCount()).Where(IsUnusedRenderContent)) {
                    Document.RenderTextures.Remove(texture);
                }
            }
            // Views
            foreach (SortedList<int, IList>[] content in data) {
                // Views have no deleted or reference check; a view stays open only when its main
                // viewport id was kept alive.
                foreach (RhinoView view in content[11].Values.SelectMany(x => x.OfType<RhinoView>())) {
                    if (!active.Contains(view.MainViewport.Id)) {
                        view.Close();
                    }
                }
            }
            // Page layouts
            foreach (SortedList<int, IList>[] content in data) {
                // Page layouts follow the same rule as views: they close unless their main
                // viewport id was kept alive.
                foreach (RhinoPageView page in content[12].Values.SelectMany(x => x.OfType<RhinoPageView>())) {
                    if (!active.Contains(page.MainViewport.Id)) {
                        page.Close();
                    }
                }
            }
        }
        /// <summary>Stream of objects currently tracked by this component.</summary>
        private IEnumerable<object> TrackedContent(RhinoDoc document) {
            // The enumeration is lazy and yields non-deleted, non-reference manifest components,
            // non-reference render materials, and views that are tracked by this authority. A null
            // document yields nothing.
            if (document != null) {
                foreach (ModelComponent component in document.Manifest) {
                    if (component.IsDeleted) { continue; }
                    if (component.IsReference == true) { continue; }
                    if (!ModelContentTracking.IsTrackedBy(component, _AuthorityId + "*")) { continue; }
                    yield return component;
                }
                foreach (RenderMaterial content in document.RenderMaterials) {
                    if (content.IsReference()) { continue; }
                    if (ModelContentTracking.IsTrackedBy(content, _AuthorityId + "*")) {
                        yield return content;
                    }
                }
                foreach (RhinoView view in document.Views) {
                    if (ModelContentTracking.IsTrackedBy(view, _AuthorityId + "*")) {
                        yield return view;
                    }
                }
            }
        }
        /// <summary>
        /// A cursor over one branch of tracked content during a single solve. ContentStream holds
        /// each type's list, and ContentIndex counts how many positional slots the solve has
        /// consumed.
        /// </summary>
        [DebuggerDisplay("{TrakingId}")]
        private class ContentBranch
        {
            public readonly string TrakingId;
            /// <summary>
            /// Holds 13 slots, indexed by casting ContentType values, starting with
            /// ContentType.None.
            /// </summary>
            public readonly IList[] ContentStream = new IList[13];
            public readonly int[] ContentIndex = new int[13];
            public ContentBranch(SortedList<int, IList>[] content, string path, int branch) {
                // The authority path and branch index are joined by a newline; for example, path
                // "g1:g2" with branch 3 gives "g1:g2\n3".
                TrakingId = $"{path}\n{branch}";
                for (ContentType loop = ContentType.None; (int) loop < ContentStream.Length; ++loop) {
                    // TryGetValue writes the found list straight into the slot. A missing branch
                    // or null content leaves the shared empty array in its place.
                    if (content == null || !content[(int) loop].TryGetValue(branch, out ContentStream[(int) loop])) {
                        ContentStream[(int) loop] = emptyContent;
                    }
                }
            }
            /// <summary>
            /// Walks backward so indexes stay valid, removing every entry from the consumed count
            /// onward, for each type from Objects up. These are the same list objects held in
            /// _Content, so removed entries are no longer passed to PurgeContent.
            /// </summary>
            public void TrimStreams() {
                for (ContentType type = ContentType.Objects; (int) type < ContentStream.Length; ++type) {
                    IList content = ContentStream[(int) type];
                    for (int loop = content.Count - 1; loop >= ContentIndex[(int) type]; --loop) {
                        content.RemoveAt(loop);
                    }
                }
            }
            /// <summary>
            /// A shared zero-length array. TrimStreams never modifies it because its loop does not
            /// run when the count is 0.
            /// </summary>
            private static readonly object[] emptyContent = new object[0];
        }
        /// <summary>
        /// Maps a content wrapper to its stream slot. Any unlisted type gives None, which
        /// SolveInstance passes to the output without pushing.
        /// </summary>
        private static ContentType GetContentType(IGH_ModelContent content) {
            if (content is GH_ModelObject) { return ContentType.Objects; }
            else if (content is GH_ModelInstanceDefinition) { return ContentType.InstanceDefinitions; }
            else if (content is Grasshopper.Rhinoceros.Annotations.GH_ModelDimensionStyle) { return ContentType.DimensionStyles; }
            else if (content is GH_ModelLayer) { return ContentType.Layers; }
            else if (content is Grasshopper.Rhinoceros.Drafting.GH_ModelLinetype) { return ContentType.Linetypes; }
            else if (content is Grasshopper.Rhinoceros.Drafting.GH_ModelHatchPattern) { return ContentType.HatchPatterns; }
            else if (content is Grasshopper.Rhinoceros.Render.GH_ModelRenderMaterial) { return ContentType.RenderMaterials; }
            else if (content is Grasshopper.Rhinoceros.Display.GH_PageLayout) { return ContentType.Layouts; }
            else return ContentType.None;
        }
        #endregion

        #region menu
        /// <summary>
        /// Release is enabled only when the active document holds content tracked by this
        /// authority. The Mode submenu checks the current mode.
        /// </summary>
        protected override void AppendAdditionalComponentMenuItems(ToolStripDropDown menu) {
            base.AppendAdditionalComponentMenuItems(menu);
            bool hasTrackedContent = TrackedContent(Instances.ActiveRhinoDoc).Any();
            Menu_AppendItem(menu, "Release Content", Menu_ReleaseClicked, hasTrackedContent, false);
            ToolStripMenuItem modeItem = Menu_AppendItem(menu, "Mode");
            Menu_AppendItem(modeItem.DropDown, TrackingMode.Insert.ToString(), Menu_InsertClicked, true, Mode == TrackingMode.Insert);
            Menu_AppendItem(modeItem.DropDown, TrackingMode.Update.ToString(), Menu_UpdateClicked, true, Mode == TrackingMode.Update);
        }
        /// <summary>
        /// Clears tracking on each item with undo recording off, and restores the earlier recording
        /// setting in finally. It then clears the component's data without re-solving.
        /// </summary>
        private void Menu_ReleaseClicked(object sender, EventArgs e) {
            if (sender is ToolStripMenuItem) {
                RhinoDoc doc = Instances.ActiveRhinoDoc;
                if (doc != null) {
                    bool undoRecording = doc.UndoRecordingEnabled;
                    try {
                        doc.UndoRecordingEnabled = false;
                        foreach (object content in TrackedContent(doc)) {
                            switch (content) {
                                case ModelComponent component:
                                    ModelContentTracking.SetTrackedBy(component, null);
                                    break;
                                case RenderContent renderContent:
                                    ModelContentTracking.SetTrackedBy(renderContent, null);
                                    break;
                                case RhinoView view:
                                    ModelContentTracking.SetTrackedBy(view, null);
                                    break;
                            }
                        }
                    } finally {
                        doc.UndoRecordingEnabled = undoRecording;
                    }
                    // The toast count is the output's volatile item count; 0 and 1 use the
                    // singular wording.
                    int count = Source.VolatileDataCount;
                    if (count >= 0 && count <= 1) {
                        doc.Views.ActiveView.ShowToast($"{count} item is no longer tracked", 24);
                    } else {
                        doc.Views.ActiveView.ShowToast($"{count} items are no longer tracked", 24);
                    }
                    ClearData();
                    ExpireDownStreamObjects();
                    OnDisplayExpired(false);
                }
            }
        }
        /// <summary>
        /// Records an undo event, persists the mode, then clears data and re-solves so content is
        /// pushed again under the new mode.
        /// </summary>
        private void Menu_InsertClicked(object sender, EventArgs e) {
            if (sender is ToolStripMenuItem) {
                RecordUndoEvent($"Set: Mode {TrackingMode.Insert}");
                Mode = TrackingMode.Insert;
                SetValue("Mode", (int) Mode);
                ClearData();
                ExpireDownStreamObjects();
                ExpireSolution(true);
            }
        }
        /// <summary>
        /// Mirrors Menu_InsertClicked for Update mode.
        /// </summary>
        private void Menu_UpdateClicked(object sender, EventArgs e) {
            if (sender is ToolStripMenuItem) {
                RecordUndoEvent($"Set: Mode {TrackingMode.Update}");
                Mode = TrackingMode.Update;
                SetValue("Mode", (int) Mode);
                ClearData();
                ExpireDownStreamObjects();
                ExpireSolution(true);
            }
        }
        #endregion

        #region attributes
        /// <summary>
        /// Button attributes that also highlight tracked objects while the component is selected.
        /// The button is hidden when a Bake input exists, and the mode is then shown as the
        /// component message instead.
        /// </summary>
        private class CustomAttributes : ExpireButtonAttributes {
            private new Component_Bake Owner => base.Owner as Component_Bake;
            public CustomAttributes(ZuiComponent owner) : base(owner) {
            }
            public override bool Selected {
                get => base.Selected;
                set {
                    // Acts only when the selection actually changes, and updates highlighting
                    // before the base state.
                    if (value != base.Selected) {
                        RhinoDoc doc = Instances.ActiveRhinoDoc;
                        if (doc != null) {
                            foreach (RhinoObject rhinoObject in doc.Objects) {
                                // Only visible, non-deleted, non-reference objects tracked by this
                                // component's authority are highlighted.
                                if (!rhinoObject.IsDeleted && !rhinoObject.IsReference && !rhinoObject.IsHidden && ModelContentTracking.IsTrackedBy(rhinoObject, Owner._AuthorityId + "*")) {
                                    rhinoObject.Highlight(value);
                                }
                            }
                        }
                        base.Selected = value;
                    }
                }
            }
            protected override string DisplayText => Owner.Mode.ToString();
            /// <summary>
            /// The button shows only when there is no Bake input, since IsActive and SolveInstance
            /// then rely on its pressed state.
            /// </summary>
            protected override bool Visible => Owner.Params.IndexOfInputParam("Bake") < 0;
            protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel) {
                base.Render(canvas, graphics, channel);
                if (channel == GH_CanvasChannel.Groups) {
                    // The message is updated while the Groups channel renders: it is empty while
                    // the button is visible and shows the mode text otherwise.
                    Owner.Message = Visible ? string.Empty : DisplayText;
                }
            }
        }
        #endregion

        /// <summary>
        /// Stored as ints under "Mode", so these numbers must not change.
        /// </summary>
        private enum TrackingMode {
            Insert = 0,
            Update = 1,
        }
    }
}
