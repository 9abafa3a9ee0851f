/*
 * Bakes Grasshopper model content into the active Rhino document and removes content it baked
 * earlier that a later solution no longer produces. Before a solution the component resolves an
 * authority id from its output and turns off view redraw. SolveInstance pushes each input item,
 * reusing earlier tracked objects per iteration in Update mode, and records pushed ids as alive.
 * AfterSolveInstance shields unsolved leftover iterations whose Bake flag is null, then restores
 * redraw. A static per-document cache of tracked content is shared by every instance, filled on
 * first use, purged at the end of the Grasshopper solution and then discarded.
 */
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Rhinoceros.Render;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;
using Rhino.Render;
using Rhino.Runtime;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace IOComponents.Rhinoceros.Baker
{
    public class Component_Bake : ZuiComponent
    {
        /// <summary>
        /// Insert pushes items with an empty track info and no bookmark, so new content is added.
        /// Update passes the branch tracking id and the id of the object baked earlier at the same
        /// position, so earlier content can be replaced.
        /// </summary>
        private enum TrackingMode
        {
            Insert,
            Update
        }

        /// <summary>
        /// Holds, for one solve iteration, the content tracked earlier for each content type, and
        /// how many entries of each type this iteration has consumed.
        /// </summary>
        [DebuggerDisplay("{TrakingId}")]
        private class ContentBranch
        {
            private static readonly object[] EmptyContent = new object[0];

            public readonly string TrakingId;

            /// <summary>
            /// 13 slots indexed by (Int32)ContentType; the constructor fills every slot.
            /// </summary>
            public readonly IList[] ContentStream = new IList[13];

            /// <summary>
            /// Per type, the number of new items (those with no ContentId) matched so far;
            /// SolveInstance post-increments it to choose the bookmark position.
            /// </summary>
            public readonly int[] ContentIndex = new int[13];

            public ContentBranch(SortedList<int, IList>[] content, string path, int branch)
            {
                // The authority id and the iteration index joined by a newline, e.g. "A:B\n0" for
                // the first iteration of authority "A:B".
                TrakingId = $"{path}\n{branch}";
                // Every slot gets either the stored list for this branch or the shared empty
                // array, so later reads never see null. A null content array, meaning nothing is
                // tracked for this authority, leaves every slot empty.
                for (ContentType type = ContentType.None; (Int32)type < ContentStream.Length; type++)
                    if (content == null || !content[(Int32)type].TryGetValue(branch, out ContentStream[(Int32)type]))
                        ContentStream[(Int32)type] = EmptyContent;
            }

            /// <summary>
            /// Drops the entries at and after ContentIndex in each stream from Objects upward, so
            /// earlier content this iteration did not reach is no longer a purge candidate and
            /// stays in the model. Example: 5 tracked objects with 3 consumed removes entries 3 and
            /// 4 from the list, not from the document. Removal runs backwards so indices stay
            /// valid; the empty array has Count 0 and is never touched.
            /// </summary>
            public void TrimStreams()
            {
                for (ContentType j = ContentType.Objects; (Int32)j < ContentStream.Length; j++)
                {
                    var stream = ContentStream[(Int32)j];
                    for (var i = stream.Count - 1; i >= ContentIndex[(Int32)j]; i--) stream.RemoveAt(i);
                }
            }
        }

        private class CustomAttributes : ExpireButtonAttributes
        {
            private new Component_Bake Owner => base.Owner as Component_Bake;

            public CustomAttributes(ZuiComponent owner) : base(owner)
            {
                
            }

            /// <summary>
            /// Selecting or deselecting the component highlights or unhighlights every live,
            /// non-reference, visible Rhino object tracked under its authority. Each change scans
            /// all document objects; with no active document nothing is highlighted.
            /// </summary>
            public override bool Selected
            {
                get => base.Selected;
                set
                {
                    // Acts only on a real change, so repeated assignments do not rescan the
                    // document.
                    if (value != base.Selected)
                    {
                        var doc = Instances.ActiveRhinoDoc;
                        if (doc != null)
                            foreach (var geometry in doc.Objects)
                                if (!geometry.IsDeleted && !geometry.IsReference && !geometry.IsHidden && ModelContentTracking.IsTrackedBy(geometry, $"{Owner._AuthorityId}*"))
                                    geometry.Highlight(value);

                        base.Selected = value;
                    }
                }
            }

            protected override string DisplayText => Owner.Mode.ToString();

            /// <summary>
            /// The button is shown only when the optional Bake input has been removed; with that
            /// input present, the input drives baking.
            /// </summary>
            protected override bool Visible => Owner.Params.IndexOfInputParam("Bake") < 0;

            [SuppressMessage("ReSharper", "AssignNullToNotNullAttribute")]
            protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
            {
                base.Render(canvas, graphics, channel);
                // While the button is visible it shows the mode itself; otherwise the mode is
                // shown as the component message.
                if(channel == GH_CanvasChannel.Groups)
                    Owner.Message = Visible ? string.Empty : DisplayText;
            }
        }

        /// <summary>
        /// Content is a list input. Bake is a secondary list of nullable booleans paired with the
        /// content items: true pushes with the current permissions, null pushes with Find only, and
        /// false skips the item so its earlier bake is purged.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new[]
        {
            new ParamDefinition(
                new Param_ModelContent { Name = "Content", NickName = "C", Description = "Content to bake", Optional = true, Access = GH_ParamAccess.list },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Boolean
                {
                    Name = "Bake",
                    NickName = "Bk",
                    Description = $"Bake behaviour:{Environment.NewLine}{Environment.NewLine}• Null → Nothing{Environment.NewLine}• True → Bake transient content to document{Environment.NewLine}• False → Unbake transient content from document",
                    Access = GH_ParamAccess.list,
                    Optional = true
                },
                ParamRelevance.Secondary
            )
        };

        private static readonly ParamDefinition[] outputs = new[]
        {
            new ParamDefinition(
                new Param_ModelContent
                {
                    Name = "Content",
                    NickName = "C",
                    Description = "Baked content",
                    Access = GH_ParamAccess.list
                },
                ParamRelevance.Binding
            )
        };

        // ReSharper disable once InconsistentNaming
        private static Dictionary<RhinoDoc, (Dictionary<string, (bool Pulled, SortedList<int, IList>[] Contents)> Content, HashSet<Guid> Active)> _Content;

        /// <summary>
        /// Persisted under "Mode" and reloaded in AddedToDocument; defaults to Update.
        /// </summary>
        private TrackingMode Mode { get; set; } = TrackingMode.Update;

        /// <summary>
        /// Flags used for pushes whose Bake flag is true; persisted under "Permissions" and toggled
        /// by the Find, Add and Modify handlers.
        /// </summary>
        private PushContentPermissions Permissions { get; set; } = PushContentPermissions.Find | PushContentPermissions.Add | PushContentPermissions.Modify;

        // ReSharper disable once InconsistentNaming
        private string _AuthorityId;

        /// <summary>
        /// Points at this component from BeforeSolveInstance, when an authority is found, until
        /// AfterSolveInstance clears it.
        /// </summary>
        public static IGH_ActiveObject ActiveBacker { get; private set; }

        public override GH_Exposure Exposure => GH_Exposure.primary;

        public override Guid ComponentGuid => new Guid("{1FAE4C7A-D84A-4F04-8400-179E13193381}");

        protected override Bitmap Icon => Instances.BakeIcon24;

        public Component_Bake() : base("Bake Content", "Bake", "Updates active Rhino model with the input content.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        {
            
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Maps content to the ContentType slot used for streams; anything unmatched returns None
        /// and passes through without being pushed.
        /// </summary>
        private static ContentType GetContentType(IGH_ModelContent content)
        {
            switch (content)
            {
                case ModelObject _: return ContentType.Objects;
                case ModelInstanceDefinition _: return ContentType.InstanceDefinitions;
                case ModelAnnotationStyle _: return ContentType.DimensionStyles;
                case ModelLayer _: return ContentType.Layers;
                case ModelLinetype _: return ContentType.Linetypes;
                case ModelHatchPattern _: return ContentType.HatchPatterns;
                case ModelRenderMaterial _: return ContentType.RenderMaterials;
                // A standard viewport without a ContentId counts as None, so it is never pushed.
                case ModelStandardViewport _: return content.ContentId == null ? ContentType.None : ContentType.Viewports;
                case ModelPageViewport _: return ContentType.Layouts;
                default: return ContentType.None;
            }
        }

        /// <summary>
        /// Returns this authority's tracked content for the document, split by type and keyed by
        /// iteration index, or null when nothing is tracked under it. The first call after the
        /// cache is cleared creates the cache and subscribes SolutionEnd on the Grasshopper
        /// document. Each document's tracked content is collected once and then shared. Marking an
        /// entry Pulled is what makes PurgeContent consider it.
        /// </summary>
        private SortedList<int, IList>[] CurrentContent(RhinoDoc doc)
        {
            if (_Content == null)
            {
                OnPingDocument().SolutionEnd += SolutionEnd;
                _Content = new Dictionary<RhinoDoc, (Dictionary<string, (bool Pulled, SortedList<int, IList>[] Contents)> Content, HashSet<Guid> Active)>();
            }
            if (!_Content.TryGetValue(doc, out var tuple))
                _Content.Add(doc, tuple = (ModelContentTracking.CollectTrackedContent(doc), new HashSet<Guid>()));
            if (!tuple.Content.TryGetValue(_AuthorityId, out var entry))
                return null;
            if (!entry.Pulled)
            {
                entry.Pulled = true;
                // The entry is a value tuple, so the changed copy must be written back to the
                // dictionary.
                tuple.Content[_AuthorityId] = entry;
            }
            return entry.Contents;
        }

        /// <summary>
        /// Lazily yields document components, render materials and views that IsTrackedBy accepts
        /// for the authority id with a trailing '*'; yields nothing for a null document.
        /// </summary>
        private IEnumerable<object> TrackedContent(RhinoDoc document)
        {
            if (document != null)
            {
                foreach (var component in document.Manifest)
                    if (!component.IsDeleted && !component.IsReference && ModelContentTracking.IsTrackedBy(component, $"{_AuthorityId}*"))
                        yield return component;
                foreach (var material in document.RenderMaterials)
                    if (!material.IsReference() && ModelContentTracking.IsTrackedBy(material, $"{_AuthorityId}*"))
                        yield return material;
                foreach (var view in document.Views)
                    if (ModelContentTracking.IsTrackedBy(view, $"{_AuthorityId}*"))
                        yield return view;
            }
        }

        private IGH_Param Source => Params.Output[0];

        /// <summary>
        /// Restores the persisted mode and permissions, with the same defaults as the property
        /// initializers.
        /// </summary>
        public override void AddedToDocument(GH_Document document)
        {
            base.AddedToDocument(document);
            Mode = (TrackingMode)GetValue("Mode", (Int32)TrackingMode.Update);
            Permissions = (PushContentPermissions)GetValue("Permissions", (Int32)(PushContentPermissions.Find | PushContentPermissions.Add | PushContentPermissions.Modify));
        }

        public override void RemovedFromDocument(GH_Document document)
        {
            base.RemovedFromDocument(document);
        }

        /// <summary>
        /// Baking is never active during undo or redo, so replaying history neither pushes nor
        /// purges. Otherwise a pressed button activates it unless ignoreButton is set; failing
        /// that, a Bake input holding any data does.
        /// </summary>
        private bool IsActive(RhinoDoc document, Boolean ignoreButton = false)
        {
            if (document.UndoActive || document.RedoActive)
                return false;
            if (!ignoreButton && (Attributes as CustomAttributes).Pressed)
                return true;
            var n = Params.IndexOfInputParam("Bake");
            return n >= 0 && !Params.Input[n].VolatileData.IsEmpty;
        }

        /// <summary>
        /// Native call into rhcommon_c taking a document serial number; SolutionEnd invokes it for
        /// each cached document that is not in undo or redo.
        /// </summary>
        [DllImport("rhcommon_c", EntryPoint = "RHC_RhHistoryUpdateDescendants", CallingConvention = CallingConvention.Cdecl)]
        private static extern void HistoryUpdateDescendants(UInt32 docSerialNumber);

        /// <summary>
        /// Resolves the authority from the Content output. When found, it publishes this component
        /// as ActiveBacker and turns redraw off on the active Rhino document, keeping the prior
        /// setting for AfterSolveInstance. Without one, _AuthorityId is null. A fresh object map is
        /// made each solution.
        /// </summary>
        protected override void BeforeSolveInstance()
        {
            base.BeforeSolveInstance();
            var doc = OnPingDocument();
            if (doc != null && ModelContentTracking.TryGetAuthority(doc, Source, out var authorities))
            {
                // Several authorities are joined with ':' into one id, which serves as the
                // tracking prefix.
                _AuthorityId = string.Join(":", authorities);
                ActiveBacker = this;
                var target = Instances.ActiveRhinoDoc;
                if (target != null)
                {
                    Redraw = (target, target.Views.RedrawEnabled);
                    target.Views.RedrawEnabled = false;
                }
            }
            else _AuthorityId = null;
            _ActiveObjectMap = PushContentContext.CreateObjectMap();
        }

        /// <summary>
        /// Object map shared by every push in one solution; AfterSolveInstance drops it.
        /// </summary>
        private IDictionary<(string ContentId, IGH_ModelContent), string> _ActiveObjectMap;

        (RhinoDoc Document, Boolean Enabled)? Redraw;

        /// <summary>
        /// Runs once per iteration. It pairs content items with Bake flags, or with the button
        /// state when the Bake input is absent, pushes each typed item into the active Rhino
        /// document and outputs the pulled results. When baking is inactive the input passes
        /// through unchanged. Exceptions become an error message on the component.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var i = 0;
            var document = Instances.ActiveRhinoDoc;
            try
            {
                string authority = null;
                // Parameters are read by name in declaration order, hence the running index.
                if (!TryGetDataList(DA, inputs[i++].Param.Name, out IGH_ModelContent[] input))
                    return;
                // Without a Bake input the only flag is the button state.
                if (!GetDataList(DA, inputs[i++].Param.Name, out bool?[] push))
                    push = new bool?[] { (Attributes as CustomAttributes).Pressed };
                input = input ?? new IGH_ModelContent[0];
                if (push == null)
                    return;
                IList<IGH_ModelContent> contentList = null;
                IList<IGH_ModelContent> bakedList = null;
                if (IsActive(document))
                {
                    // The branch key is the zero-based iteration index, so each iteration reuses
                    // content tracked under the same index in earlier solutions.
                    var branch = new ContentBranch(CurrentContent(document), _AuthorityId, RunCount - 1);
                    // Lists are built only for outputs that exist; with no "Baked" output,
                    // bakedList stays null.
                    contentList = Params.IndexOfOutputParam("Content") >= 0 ? new List<IGH_ModelContent>() : null;
                    bakedList = Params.IndexOfOutputParam("Baked") >= 0 ? new List<IGH_ModelContent>() : null;
                    MeshingParameters meshingParams = null;
                    if (input.Length > 0)
                    {
                        // Meshing parameters are fetched only when some standard view has shading
                        // enabled.
                        if (document.Views.GetStandardRhinoViews().Any(x => x.DisplayPipeline.DisplayPipelineAttributes.ShadingEnabled))
                            meshingParams = document.GetCurrentMeshingParameters();

                        foreach (var tuple in input.ZipOrLast(push, (Content, Push) => (Content, Push)))
                        {
                            (var item, var pushFlag) = tuple;
                            IGH_ModelContent bakedItem = null, contentItem = item;
                            var type = GetContentType(contentItem);

                            if (type != ContentType.None)
                            {
                                var stream = branch?.ContentStream[(Int32)type];
                                // Only items without a ContentId consume a slot of their type; the
                                // rest get Int32.MaxValue, which never indexes the stream, so they
                                // get no bookmark. Example: three new curves against 2 tracked
                                // objects take indices 0, 1 and 2, and the third finds no
                                // bookmark.
                                var sourceIndex = item.ContentId == null ? branch != null ? branch.ContentIndex[(Int32)type]++ : Int32.MaxValue : Int32.MaxValue;
                                // With false nothing is pushed and the item is not kept alive, so
                                // content it baked before is purged at solution end.
                                if (pushFlag != false)
                                {
                                    // Bookmarks exist only for Objects: the Id of the object baked
                                    // earlier at this position, which Update mode hands to the
                                    // push.
                                    var bookmark = stream != null && type == ContentType.Objects && sourceIndex < stream.Count ? ((RhinoObject)stream[sourceIndex]).Id : Guid.Empty;

                                    // True uses the configured permissions; null uses Find only,
                                    // so existing content is located but not added or modified.
                                    var context = ((PushContentContext)(pushFlag == true ? Permissions : PushContentPermissions.Find)).Content(_ActiveObjectMap, Source, Mode == TrackingMode.Update ? ModelContentEnabler.TrackInfo.Parse(branch.TrakingId) : ModelContentEnabler.TrackInfo.Empty, authority, document, PushContentContext.CreateObjectAttributes(Mode == TrackingMode.Update ? bookmark : Guid.Empty));
                                    if (item.PushContent(context, out var runtimeId))
                                    {
                                        var id = new ModelContentId(context.Target, Guid.Parse(runtimeId));
                                        // Newly pushed items register their id as alive so
                                        // PurgeContent keeps them.
                                        if (item.ContentId == null)
                                            KeepAliveContent(document, id.ContentId);
                                        item = item.PullContent(id);
                                        // Render meshes are built only for objects pushed with
                                        // true.
                                        if (pushFlag == true && type == ContentType.Objects && meshingParams != null)
                                            document.Objects.Find(id.ContentId).CreateMeshes(MeshType.Render, meshingParams, false);
                                    }
                                    else if (pushFlag == true)
                                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Failed to {Mode.ToString().ToLower()} {item} at {DA.ParameterTargetPath(0)} ({contentList.Count})");
                                }
                            }

                            contentList?.Add(item);
                            bakedList?.Add(bakedItem);
                        }
                    }
                    // A trailing null flag leaves the rest untouched: unmatched earlier content is
                    // dropped from this branch's purge list.
                    if (push.LastOrDefault() == null)
                        branch.TrimStreams();
                }
                var j = 0;
                // When inactive, contentList is null and the input passes through.
                TrySetDataList(DA, outputs[j++].Param.Name, () => contentList ?? input);
            }
            catch (Exception error)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, error.Message);
            }
        }

        /// <summary>
        /// Iterations at or above RunCount were not solved this time; their tracked lists are
        /// cleared when the Bake branch mapped to them ends in null, so they escape the purge. The
        /// branch index is clamped to the last Bake branch: with 3 Bake branches, leftover
        /// iteration 4 reads branch 2. Per-solution state is then released and redraw restored.
        /// </summary>
        protected override void AfterSolveInstance()
        {
            var bakeIndex = Params.IndexOfInputParam("Bake");
            if (bakeIndex >= 0 && _Content != null)
            {
                var documents = _Content.Keys.ToArray();
                // StructureProxy exposes the Bake data branch by branch.
                var bakeInput = Params.Input[bakeIndex].VolatileData.StructureProxy;
                foreach (var document in documents)
                {
                    if (IsActive(document, true))
                    {
                        var contents = CurrentContent(document);
                        if (contents != null)
                            for (var i = 0; i < contents.Length; i++)
                            {
                                var content = contents[i];
                                foreach (var batch in content)
                                    if(batch.Key >= RunCount)
                                    if (bakeInput[Math.Min(bakeInput.Count - 1, batch.Key)].Cast<GH_Boolean>().LastOrDefault() == null)
                                            batch.Value.Clear();
                            }
                    }
                }
            }
            _ActiveObjectMap = null;
            ActiveBacker = null;
            // Redraw is restored only if BeforeSolveInstance turned it off.
            if (Redraw != null)
            {
                Redraw.Value.Document.Views.RedrawEnabled = Redraw.Value.Enabled;
                Redraw = null;
            }
            base.AfterSolveInstance();
        }

        /// <summary>
        /// Unsubscribes itself, purges pulled content in every cached document, then runs the
        /// native history update for documents not in undo or redo. Documents are captured first
        /// because PurgeContent sets _Content to null.
        /// </summary>
        private static void SolutionEnd(object sender, GH_SolutionEventArgs e)
        {
            (sender as GH_Document).SolutionEnd -= SolutionEnd;
            var documents = _Content.Keys.ToArray();
            PurgeContent();
            foreach (var document in documents)
                if (!document.UndoActive && !document.RedoActive)
                    HistoryUpdateDescendants(document.RuntimeSerialNumber);
        }

        /// <summary>
        /// Relies on CurrentContent having created the document's cache entry; the dictionary
        /// indexer throws otherwise.
        /// </summary>
        private static void KeepAliveContent(RhinoDoc document, Guid contentId)
        {
            _Content[document].Active.Add(contentId);
        }

        /// <summary>
        /// Purges only each document's pulled entries. The finally clears the cache even on
        /// failure, so the next solution collects tracked content afresh and subscribes again.
        /// </summary>
        private static void PurgeContent()
        {
            try
            {
                foreach (var entry in _Content)
                {
                    var Document = entry.Key;
                    var (Content, Active) = entry.Value;
                    var source = Content.Values.Where(x => x.Pulled).Select(x => x.Contents);
                    // ReSharper disable once PossibleNullReferenceException
                    PurgeContent(Document, source, Active);
                }
            }
            finally
            {
                _Content = null;
            }
        }

        /// <summary>
        /// Deletes stale tracked content kind by kind: objects, instance definitions, dimension
        /// styles, layers, linetypes, hatch patterns, then unused materials and render content, and
        /// finally closes views and layouts. Objects and definitions go first, so that materials
        /// they used can be checked for remaining use afterwards. Any id in active survives.
        /// </summary>
        private static void PurgeContent(RhinoDoc Document, IEnumerable<SortedList<int, IList>[]> data, HashSet<Guid> active)
        {
            // A deletion candidate is live, not a reference, and not kept alive in this solution.
            bool DeleteTransient(ModelComponent component) => !component.IsDeleted && !component.IsReference && !active.Contains(component.Id);

            var materials = new List<Material>();

            foreach (var bundle in data)
            {
                // Disposed wrappers are skipped and live ones are found again by Id;
                // instance-definition geometry and undeletable objects are left alone.
                foreach (var component in bundle[(Int32)ContentType.Objects].Values.SelectMany(x => x.OfType<RhinoObject>()).Select(x => !x.Disposed ? Document.Objects.Find(x.Id) : null).Where(x => x != null && DeleteTransient(x) && x.IsDeletable && !x.IsInstanceDefinitionGeometry))
                {
                    // The material index is read before deletion; materials of deleted objects are
                    // gathered for the material pass.
                    var material = component.Attributes.MaterialIndex;
                    if (Document.Objects.Delete(component, true, true) && material >= 0)
                        materials.Add(Document.Materials[material]);
                }
            }

            foreach (var bundle in data)
            {
                // Ordered by use count; the materials of their geometry are gathered before the
                // definitions are deleted.
                var instances = bundle[(Int32)ContentType.InstanceDefinitions].Values.SelectMany(x => x.OfType<InstanceDefinition>()).Where(DeleteTransient).OrderBy(x => x.UseCount());
                materials.AddRange(instances.SelectMany(x => x.GetObjects()).Select(x => Document.Materials[x.Attributes.MaterialIndex]).Where(x => x != null && x.Index >= 0));
                foreach (var instance in instances)
                    Document.InstanceDefinitions.Delete(instance.Index, false, true);
            }

            foreach (var bundle in data)
                foreach (var component in bundle[(Int32)ContentType.DimensionStyles].Values.SelectMany(x => x.OfType<DimensionStyle>()).Where(DeleteTransient))
                    Document.DimStyles.Delete(component.Index, true);

            foreach (var bundle in data)
            {
                // Deletes layers whose GetChildren returns null, repeating until a pass deletes
                // none, so a parent whose tracked children went in one pass is tried in the next.
                // Layers actually deleted hand their render materials to the material pass.
                var layers = bundle[(Int32)ContentType.Layers].Values.SelectMany(x => x.OfType<Layer>()).Where(DeleteTransient).ToArray();
                while (Document.Layers.Delete(layers.Where(x => !x.IsDeleted && x.GetChildren() == null).Select(x => x.Index), true) > 0) ;
                var deleted = layers.Where(x => x.IsDeleted);
                materials.AddRange(deleted.Select(x => Document.Materials[x.RenderMaterialIndex]).Where(x => x != null && x.Index >= 0));
            }

            foreach (var bundle in data)
            {
                var linetypes = bundle[(Int32)ContentType.Linetypes].Values.SelectMany(x => x.OfType<Linetype>()).Where(DeleteTransient);
                Document.Linetypes.Delete(linetypes.Select(x => x.Index), true);
            }

            foreach (var bundle in data)
                foreach (var component in bundle[(Int32)ContentType.HatchPatterns].Values.SelectMany(x => x.OfType<HatchPattern>()).Where(DeleteTransient))
                    Document.HatchPatterns.Delete(component.Index, true);

            foreach (var bundle in data)
            {
                // Tracked and gathered materials are deleted only when unused; Distinct keeps each
                // index from being deleted twice.
                var indices = bundle[(Int32)ContentType.Materials].Values.SelectMany(x => x.OfType<Material>()).Concat(materials).Where(x => DeleteTransient(x) && !(x.UseCount > 0)).Select(x => x.Index).Distinct();
                foreach (var index in indices)
                    Document.Materials.DeleteAt(index);
            }

            // Render content is removed only when unused, not a reference and not kept alive.
            foreach (var bundle in data)
                foreach (var renderContent in bundle[(Int32)ContentType.RenderMaterials].Values.SelectMany(x => x.OfType<RenderMaterial>()).OrderBy(x => x.UseCount()).Where(x => x.UseCount() <= 0 && !x.IsReference() && !active.Contains(x.Id)))
                    Document.RenderMaterials.Remove(renderContent);

            foreach (var bundle in data)
                foreach (var renderContent in bundle[(Int32)ContentType.RenderEnvironments].Values.SelectMany(x => x.OfType<RenderEnvironment>()).OrderBy(x => x.UseCount()).Where(x => x.UseCount() <= 0 && !x.IsReference() && !active.Contains(x.Id)))
                    Document.RenderEnvironments.Remove(renderContent);

            foreach (var bundle in data)
                foreach (var renderContent in bundle[(Int32)ContentType.RenderTextures].Values.SelectMany(x => x.OfType<RenderTexture>()).OrderBy(x => x.UseCount()).Where(x => x.UseCount() <= 0 && !x.IsReference() && !active.Contains(x.Id)))
                    Document.RenderTextures.Remove(renderContent);

            // Views and layouts are closed unless their main viewport id was kept alive.
            foreach (var bundle in data)
                foreach (var view in bundle[(Int32)ContentType.Viewports].Values.SelectMany(x => x.OfType<RhinoView>()))
                    if (!active.Contains(view.MainViewport.Id))
                        view.Close();
            foreach (var bundle in data)
                foreach (var page in bundle[(Int32)ContentType.Layouts].Values.SelectMany(x => x.OfType<RhinoPageView>()))
                    if (!active.Contains(page.MainViewport.Id))
                        page.Close();
        }

        public override void CreateAttributes()
        {
            m_attributes = new CustomAttributes(this);
        }

        /// <summary>
        /// False keeps the standard Grasshopper bake away from this component, which bakes on its
        /// own.
        /// </summary>
        public override bool IsBakeCapable => false;

        protected override void AppendAdditionalComponentMenuItems(ToolStripDropDown menu)
        {
            base.AppendAdditionalComponentMenuItems(menu);
            // Release is enabled only when something in the active document is tracked under this
            // authority.
            var enabled = TrackedContent(Instances.ActiveRhinoDoc).Any();
            Menu_AppendItem(menu, "Release Content", Menu_ReleaseClicked, enabled);
            var menuItem = Menu_AppendItem(menu, "Mode");
            Menu_AppendItem(menuItem.DropDown, TrackingMode.Insert.ToString(), Menu_InsertClicked, true, Mode == TrackingMode.Insert);
            Menu_AppendItem(menuItem.DropDown, TrackingMode.Update.ToString(), Menu_UpdateClicked, true, Mode == TrackingMode.Update);
        }

        /// <summary>
        /// Strips tracking from every item tracked under this authority, with undo recording off
        /// and restored in finally, so the content no longer matches this authority. The toast
        /// count comes from the output's item count, not from the released set.
        /// </summary>
        private void Menu_ReleaseClicked(object sender, EventArgs e)
        {
            if (sender is ToolStripMenuItem)
            {
                var document = Instances.ActiveRhinoDoc;
                if (document != null)
                {
                    var objects = new List<RhinoObject>();
                    var enabled = document.UndoRecordingEnabled;
                    try
                    {
                        document.UndoRecordingEnabled = false;
                        foreach (var trackedContent in TrackedContent(document))
                        {
                            switch (trackedContent)
                            {
                                case RhinoObject o:
                                    ModelContentTracking.SetTrackedBy(o, null);
                                    objects.Add(o);
                                    break;
                                case ModelComponent c:
                                    ModelContentTracking.SetTrackedBy(c, null);
                                    break;
                                case RenderContent r:
                                    ModelContentTracking.SetTrackedBy(r, null);
                                    break;
                                case RhinoView r:
                                    ModelContentTracking.SetTrackedBy(r, null);
                                    break;
                            }
                        }
                    }
                    finally
                    {
                        document.UndoRecordingEnabled = enabled;
                    }
                    var count = Source.VolatileDataCount;
                    if(count > 1)
                        document.Views.ActiveView.ShowToast($"{count} items are no longer tracked", 24);
                    else
                        document.Views.ActiveView.ShowToast($"{count} item is no longer tracked", 24);
                    // Clearing and expiring downstream drops outputs that still refer to the
                    // released content.
                    ClearData();
                    this.ExpireDownStreamObjects();
                    OnDisplayExpired(false);
                }
            }
        }

        /// <summary>
        /// A mode change records undo, persists the mode and expires the solution, so content is
        /// pushed again under the new mode.
        /// </summary>
        private void Menu_InsertClicked(object sender, EventArgs e)
        {
            if (sender is ToolStripMenuItem)
            {
                RecordUndoEvent($"Set: Mode {TrackingMode.Insert}");
                Mode = TrackingMode.Insert;
                SetValue("Mode", (Int32)Mode);
                ClearData();
                this.ExpireDownStreamObjects();
                ExpireSolution(true);
            }
        }
        private void Menu_UpdateClicked(object sender, EventArgs e)
        {
            if (sender is ToolStripMenuItem s)
            {
                RecordUndoEvent($"Set: Mode {TrackingMode.Update}");
                Mode = TrackingMode.Update;
                SetValue("Mode", (Int32)Mode);
                ClearData();
                this.ExpireDownStreamObjects();
                ExpireSolution(true);
            }
        }
        /// <summary>
        /// Toggles one permission flag, persists it and recomputes; the Add and Modify handlers
        /// follow the same pattern.
        /// </summary>
        private void Menu_FindClicked(object sender, EventArgs e)
        {
            if (sender is ToolStripMenuItem s)
            {
                RecordUndoEvent("Set: Access");
                if (Permissions.HasFlag(PushContentPermissions.Find))
                    Permissions &= ~PushContentPermissions.Find;
                else
                    Permissions |= PushContentPermissions.Find;
                SetValue("Permissions", (Int32)Permissions);
                ClearData();
                this.ExpireDownStreamObjects();
                ExpireSolution(true);
            }
        }
        private void Menu_AddClicked(object sender, EventArgs e)
        {
            if (sender is ToolStripMenuItem s)
            {
                RecordUndoEvent("Set: Access");
                if (Permissions.HasFlag(PushContentPermissions.Add))
                    Permissions &= ~PushContentPermissions.Add;
                else
                    Permissions |= PushContentPermissions.Add;
                SetValue("Permissions", (Int32)Permissions);
                ClearData();
                this.ExpireDownStreamObjects();
                ExpireSolution(true);
            }
        }
        private void Menu_ModifyClicked(object sender, EventArgs e)
        {
            if (sender is ToolStripMenuItem s)
            {
                RecordUndoEvent("Set: Access");
                if (Permissions.HasFlag(PushContentPermissions.Modify))
                    Permissions &= ~PushContentPermissions.Modify;
                else
                    Permissions |= PushContentPermissions.Modify;
                SetValue("Permissions", (Int32)Permissions);
                ClearData();
                this.ExpireDownStreamObjects();
                ExpireSolution(true);
            }
        }
    }
}
