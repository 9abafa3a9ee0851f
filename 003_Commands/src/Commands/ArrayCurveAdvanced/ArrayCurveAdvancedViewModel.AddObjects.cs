/*
 * Computes array placement transforms along a curve, from either selected objects or a block
 * definition, and writes the results into the Rhino document as tagged copies. The placements from
 * an earlier run of this command can be re-derived on a new curve, by finding that run's objects
 * through their ArrayCurveAdvancedUserData and recomputing its transforms. This gives reference
 * parameters and orientation for the between-existing mode. When objects are added, each copy gets
 * attributes, user data and history, then per-member and whole-array groups. The session methods
 * let Escape cancel long loops, and BeginCancelSession must pair with EndCancelSession so the
 * handler and prompt are restored.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Diagnostics;
using Eto.Forms;
using Eto.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;
using Transform = Rhino.Geometry.Transform;


namespace Commands.Commands.ArrayCurveAdvanced
{
    public partial class ArrayCurveAdvancedViewModel : Rhino.UI.ViewModel
    {
        /// <summary>
        /// Returns an empty list when the curve or parameters are null, or when block mode has no
        /// resolvable definition. ModeSelectedIndex 1 uses the block definition in
        /// m_selected_block_id, and any other value uses the selected objects' geometry.
        /// </summary>
        List<Transform> ComputeTransformsWith(Curve curve, ArrayCurveAdvancedParameters parameters, Func<bool> cancelRequested)
        {
            if (curve == null || parameters == null)
                return new List<Transform>();

            // Between-existing mode takes curve parameters and orientation from the reference
            // array named by m_between_reference_instance. It passes the derived copy of the
            // parameters on to the calculation, not the caller's object.
            if (parameters.OrientationMode == ArrayCurveOrientationMode.BetweenExisting)
            {
                var reference_params = GatherReferenceParams(curve);
                var derived_params = ApplyReferenceOrientation(parameters, Document, m_between_reference_instance, out var reference_orientation);
                if (ModeSelectedIndex == 1)
                {
                    var definition = Document?.InstanceDefinitions.FindId(m_selected_block_id);
                    if (definition == null)
                        return new List<Transform>();
                    return ArrayCurveAdvanced.ComputeArrayBetween(
                        curve, definition,
                        reference_params,
                        derived_params, reference_orientation,
                        cancelRequested).ToList();
                }

                // Objects without geometry are dropped, and a null selection becomes an empty
                // array rather than a null argument.
                var source_geometries = m_selected_rhino_objects?.Select(o => o.Geometry).Where(g => g != null).ToArray()
                    ?? Array.Empty<Rhino.Geometry.GeometryBase>();
                return ArrayCurveAdvanced.ComputeArrayBetween(
                    curve, source_geometries,
                    reference_params,
                    derived_params, reference_orientation,
                    cancelRequested).ToList();
            }

            if (ModeSelectedIndex == 0)
            {
                var source_geometries = m_selected_rhino_objects?.Select(o => o.Geometry).Where(g => g != null).ToArray()
                    ?? Array.Empty<Rhino.Geometry.GeometryBase>();
                return ArrayCurveAdvanced.ComputeArray(curve, source_geometries, parameters, m_orientation_geometry, cancelRequested).ToList();
            }
            else
            {
                var definition = Document?.InstanceDefinitions.FindId(m_selected_block_id);
                if (definition == null)
                    return new List<Transform>();
                return ArrayCurveAdvanced.ComputeArray(curve, definition, parameters, m_orientation_geometry, cancelRequested).ToList();
            }
        }

        /// <summary>
        /// Instance shortcut that feeds the current document and reference instance into the static
        /// overload.
        /// </summary>
        List<double> GatherReferenceParams(Curve curve)
            => GatherReferenceParams(Document, m_between_reference_instance, curve);

        /// <summary>
        /// Rebuilds the reference array's layout on the given curve and returns one curve parameter
        /// per placed member. It returns an empty list on any missing input, an unknown instance,
        /// unreadable stored parameters, a missing block definition or no resolvable source
        /// objects.
        /// </summary>
        public static List<double> GatherReferenceParams(RhinoDoc doc, Guid referenceInstance, Curve curve)
        {
            var parameter_values = new List<double>();
            if (doc == null || curve == null || referenceInstance == Guid.Empty)
                return parameter_values;

            ArrayCurveAdvancedUserData chain_user_data = null;
            // Keyed by SourceIndex → ensures objects_in_order respects the chain's input sequence rather than GetObjectList's insertion order.
            var sources_by_index = new SortedDictionary<int, Guid>();
            foreach (var rh_obj in doc.Objects.GetObjectList(Rhino.DocObjects.ObjectType.AnyObject))
            {
                var user_data = ArrayCurveAdvancedUserData.TryGet(rh_obj);
                if (user_data == null || user_data.CommandInstance != referenceInstance)
                    continue;
                // An object whose stored SelfId names a different object carries user data copied
                // from elsewhere, so it is not treated as a member of the chain.
                if (user_data.SelfId != Guid.Empty && user_data.SelfId != rh_obj.Id)
                    continue;

                // The first matching member supplies the stored parameters, block id and
                // orientation geometry for the whole chain.
                if (chain_user_data == null)
                    chain_user_data = user_data;

                if (!user_data.WasBlockMode && user_data.SourceObjectId != Guid.Empty && !sources_by_index.ContainsKey(user_data.SourceIndex))
                    sources_by_index[user_data.SourceIndex] = user_data.SourceObjectId;
            }

            if (chain_user_data == null)
                return parameter_values;

            var chain_params = ArrayCurveAdvancedParametersJson.Deserialize(chain_user_data.ParametersJson);
            if (chain_params == null)
                return parameter_values;

            // A stored orientation id whose object no longer exists yields null, and the
            // recomputation then runs without orientation geometry.
            var orientation_geom = chain_user_data.OrientationGeometryId != Guid.Empty
                ? doc.Objects.FindId(chain_user_data.OrientationGeometryId)?.Geometry
                : null;

            IEnumerable<Transform> transforms;
            if (chain_user_data.WasBlockMode)
            {
                var definition = doc.InstanceDefinitions.FindId(chain_user_data.BlockDefinitionId);
                if (definition == null)
                    return parameter_values;
                transforms = ArrayCurveAdvanced.ComputeArray(curve, definition, chain_params, orientation_geom);
            }
            else
            {
                var source_geoms = new List<Rhino.Geometry.GeometryBase>();
                foreach (var guid in sources_by_index.Values)
                {
                    var geom = doc.Objects.FindId(guid)?.Geometry;
                    if (geom != null)
                        source_geoms.Add(geom);
                }
                if (source_geoms.Count == 0)
                    return parameter_values;
                // Sources are passed in SourceIndex order, e.g. indices 2, 0, 1 are supplied as 0,
                // 1, 2, so the recomputed members follow the original input order.
                transforms = ArrayCurveAdvanced.ComputeArray(curve, source_geoms.ToArray(), chain_params, orientation_geom);
            }

            // Materialising the sequence first means that, if ComputeArray defers its work, it has
            // fully run before the static LastMemberParameters is read below.
            var transform_list = transforms as IList<Transform> ?? new List<Transform>(transforms);
            var chain_member_parameters = ArrayCurveAdvanced.LastMemberParameters;
            // The published parameters are used only when there is exactly one per transform. A
            // count mismatch means they belong to some other computation.
            if (chain_member_parameters != null && chain_member_parameters.Count == transform_list.Count)
            {
                parameter_values.AddRange(chain_member_parameters);
                return parameter_values;
            }

            // Fall back to anchor-transform when the chain path didn't publish params.
            var anchor = ArrayCurveAdvanced.LastPlacementAnchor(chain_params);
            // Each transform moves the anchor point into place, and the closest curve parameter to
            // it is recorded. Points where ClosestPoint fails are skipped, so this list can be
            // shorter than the transform list.
            foreach (var t in transform_list)
            {
                var anchor_world = anchor;
                anchor_world.Transform(t);
                if (curve.ClosestPoint(anchor_world, out var parameter))
                    parameter_values.Add(parameter);
            }
            return parameter_values;
        }

        /// <summary>
        /// Builds the parameters a between-existing run actually uses. It also returns, through the
        /// out argument, the reference chain's orientation geometry, or null when there is none.
        /// </summary>
        public static ArrayCurveAdvancedParameters ApplyReferenceOrientation(
            ArrayCurveAdvancedParameters betweenParams,
            RhinoDoc doc,
            Guid referenceInstance,
            out Rhino.Geometry.GeometryBase orientationObject)
        {
            orientationObject = null;
            // A JSON round trip makes an independent copy, so changing the mode below leaves
            // betweenParams untouched. If the round trip fails, the original is returned
            // unchanged.
            var derived_params = ArrayCurveAdvancedParametersJson.Deserialize(
                ArrayCurveAdvancedParametersJson.Serialize(betweenParams));
            if (derived_params == null)
                return betweenParams;

            // Curvature is the default so the derived copy never keeps the between-existing mode,
            // even when no reference chain is found.
            derived_params.OrientationMode = ArrayCurveOrientationMode.Curvature;

            if (doc == null || referenceInstance == Guid.Empty)
                return derived_params;

            // Unlike GatherReferenceParams, only the first valid member is needed here, so the
            // scan stops at it.
            ArrayCurveAdvancedUserData chain_user_data = null;
            foreach (var rh_obj in doc.Objects.GetObjectList(Rhino.DocObjects.ObjectType.AnyObject))
            {
                var user_data = ArrayCurveAdvancedUserData.TryGet(rh_obj);
                if (user_data == null || user_data.CommandInstance != referenceInstance)
                    continue;
                if (user_data.SelfId != Guid.Empty && user_data.SelfId != rh_obj.Id)
                    continue;
                chain_user_data = user_data;
                break;
            }
            if (chain_user_data == null)
                return derived_params;

            var chain_params = ArrayCurveAdvancedParametersJson.Deserialize(chain_user_data.ParametersJson);
            if (chain_params != null)
            {
                // The orientation mode and flip state come from the reference chain, so new
                // members are oriented the way its members were.
                derived_params.OrientationMode = chain_params.OrientationMode;
                derived_params.FlipOrientation = chain_params.FlipOrientation;
            }

            if (chain_user_data.OrientationGeometryId != Guid.Empty)
            {
                orientationObject = doc.Objects.FindId(chain_user_data.OrientationGeometryId)?.Geometry;
            }
            return derived_params;
        }

        /// <summary>
        /// Returns whether Escape has been pressed during the current cancel session. RhinoApp.Wait
        /// lets pending messages, including the Escape event, be processed. It runs at most once
        /// per 50 ms so tight loops are not slowed by it.
        /// </summary>
        bool PollEscapeCancel()
        {
            if (m_escape_pump_timer != null && m_escape_pump_timer.ElapsedMilliseconds >= 50)
            {
                if (!m_prompt_shown)
                {
                    RhinoApp.SetCommandPrompt(m_busy_prompt);
                    m_prompt_shown = true;
                }
                RhinoApp.Wait();
                // Restarting the stopwatch starts the next 50 ms window from now rather than from
                // the session start.
                m_escape_pump_timer.Restart();
            }
            return m_escape_pressed;
        }

        /// <summary>
        /// Handler attached to RhinoApp.EscapeKeyPressed for the length of a cancel session. It
        /// only sets the flag that PollEscapeCancel reports.
        /// </summary>
        void OnEscapeFlag(object sender, EventArgs e)
        {
            m_escape_pressed = true;
        }

        /// <summary>
        /// Starts an Escape-cancellable section. It clears the flag, records the current prompt for
        /// EndCancelSession to restore, attaches the Escape handler and shows the busy message
        /// immediately.
        /// </summary>
        void BeginCancelSession(string busyPrompt)
        {
            m_escape_pressed = false;
            m_busy_prompt = busyPrompt;
            m_escape_pump_timer = Stopwatch.StartNew();
            m_prior_prompt = RhinoApp.CommandPrompt;
            RhinoApp.EscapeKeyPressed += OnEscapeFlag;
            m_prompt_shown = true;
            RhinoApp.SetCommandPromptMessage(busyPrompt);
            RhinoApp.Wait();
        }

        /// <summary>
        /// Must run after every BeginCancelSession, in a finally block, so the handler is detached
        /// even when the loop exits early or throws.
        /// </summary>
        void EndCancelSession()
        {
            RhinoApp.EscapeKeyPressed -= OnEscapeFlag;
            if (m_prompt_shown)
            {
                RhinoApp.SetCommandPrompt(m_prior_prompt);
                m_prompt_shown = false;
            }
        }

        /// <summary>
        /// Status text for the dialog. Up to one target curve shows the conduit's transform count.
        /// With several curves it shows the total and the curve count, e.g. 12 transforms over 3
        /// curves reads "Object count: 12 (3 curves)".
        /// </summary>
        public string TransformCount
        {
            get
            {
                int curve_count = Conduit?.TargetCurveCount ?? 0;
                if (curve_count <= 1)
                    return String.Format(Localization.LocalizeString("Object count: {0}", 2704), Conduit?.Transforms?.Count ?? 0);
                return string.Format(Localization.LocalizeString("Object count: {0} ({1} curves)", 3394), Conduit.TotalTransformCount, curve_count);
            }
        }

        /// <summary>
        /// Drops the per-member attributes kept from earlier output, so the next build starts from
        /// source or default attributes.
        /// </summary>
        internal void ClearPreservedAttributes()
        {
            m_preserved_attributes = null;
        }

        /// <summary>
        /// Merges attributes for a rebuilt copy. Each tracked attribute the copy still has at its
        /// baseline value, recorded from the source at creation, takes the source's current value.
        /// Any attribute changed on the copy keeps the copy's value. For example, with baseline
        /// layer 3, a copy still on layer 3 follows a source now on layer 5, while a copy moved to
        /// layer 7 stays on 7.
        /// </summary>
        internal static ObjectAttributes ResolveEditAttributes(ObjectAttributes copyAttrs, ArrayCurveAdvancedUserData ud, ObjectAttributes sourceAttrs)
        {
            var result = copyAttrs.Duplicate();
            // Without a source or a recorded baseline there is nothing to compare, so the copy's
            // attributes are returned unchanged as a duplicate.
            if (sourceAttrs == null || ud == null || !ud.HasBaseline)
                return result;
            var baseline = ud.Baseline;

            if (copyAttrs.LayerIndex == baseline.Layer)
                result.LayerIndex = sourceAttrs.LayerIndex;

            // Each value is compared together with its source setting. A copy switched from
            // by-layer to an explicit colour of the same value still counts as edited.
            if (copyAttrs.ObjectColor.ToArgb() == baseline.Color && (int)copyAttrs.ColorSource == baseline.ColorSource)
            {
                result.ObjectColor = sourceAttrs.ObjectColor;
                result.ColorSource = sourceAttrs.ColorSource;
            }

            if (copyAttrs.LinetypeIndex == baseline.Linetype && (int)copyAttrs.LinetypeSource == baseline.LinetypeSource)
            {
                result.LinetypeIndex = sourceAttrs.LinetypeIndex;
                result.LinetypeSource = sourceAttrs.LinetypeSource;
            }

            // Scale has no source setting, so only the value is compared, within NearlyEqual's
            // tolerance.
            if (NearlyEqual(copyAttrs.LinetypePatternScale, baseline.LinetypeScale))
                result.LinetypePatternScale = sourceAttrs.LinetypePatternScale;

            if (copyAttrs.PlotColor.ToArgb() == baseline.PlotColor && (int)copyAttrs.PlotColorSource == baseline.PlotColorSource)
            {
                result.PlotColor = sourceAttrs.PlotColor;
                result.PlotColorSource = sourceAttrs.PlotColorSource;
            }

            if (NearlyEqual(copyAttrs.PlotWeight, baseline.PlotWeight) && (int)copyAttrs.PlotWeightSource == baseline.PlotWeightSource)
            {
                result.PlotWeight = sourceAttrs.PlotWeight;
                result.PlotWeightSource = sourceAttrs.PlotWeightSource;
            }

            if (copyAttrs.SectionStyleIndex == baseline.SectionStyle)
                result.SectionStyleIndex = sourceAttrs.SectionStyleIndex;

            if ((int)copyAttrs.MaterialSource == baseline.MaterialSource && copyAttrs.MaterialIndex == baseline.MaterialIndex)
            {
                result.MaterialSource = sourceAttrs.MaterialSource;
                result.MaterialIndex = sourceAttrs.MaterialIndex;
            }

            return result;
        }

        /// <summary>
        /// Absolute tolerance of 1e-9, used for the double-valued attributes so tiny rounding
        /// differences still count as unchanged.
        /// </summary>
        static bool NearlyEqual(double a, double b)
        {
            return Math.Abs(a - b) <= 1e-9;
        }

        /// <summary>
        /// Picks the attributes for one output member. Attributes preserved under (sourceObjectId,
        /// memberIndex) win over the fallback, and the document defaults are used when both are
        /// null. Block mode passes Guid.Empty as the source id.
        /// </summary>
        ObjectAttributes BuildOutputAttributes(Guid sourceObjectId, int memberIndex, ObjectAttributes fallback)
        {
            ObjectAttributes copyAttrs = fallback;
            if (m_preserved_attributes != null && m_preserved_attributes.TryGetValue((sourceObjectId, memberIndex), out var found))
                copyAttrs = found;

            // The chosen attributes are duplicated so the preserved entry and the shared fallback
            // are not changed by the edits below.
            copyAttrs = copyAttrs?.Duplicate() ?? Document.CreateDefaultAttributes();

            // Iterating backwards keeps the indices of entries not yet visited valid while entries
            // are removed. Old ArrayCurveAdvancedUserData is stripped so each output carries only
            // the record added by its caller.
            for (int i = copyAttrs.UserData.Count - 1; i >= 0; i--)
            {
                if (copyAttrs.UserData[i] is ArrayCurveAdvancedUserData)
                    copyAttrs.UserData.Remove(copyAttrs.UserData[i]);
            }

            // Clear groups (rebuilt by AddObjectsToDocument), force visible.
            copyAttrs.RemoveFromAllGroups();
            copyAttrs.Visible = true;

            return copyAttrs;
        }

        /// <summary>
        /// Restores the selection state for a relayout by writing the backing fields directly. A
        /// null source array becomes empty, so later Length reads do not throw.
        /// </summary>
        public void PrepareForRelayout(int mode, Rhino.DocObjects.RhinoObject[] sources, Guid blockId, Guid orientationObjectId)
        {
            m_mode_selected_index = mode;
            m_selected_rhino_objects = sources ?? Array.Empty<Rhino.DocObjects.RhinoObject>();
            m_selected_block_id = blockId;
            m_orientation_object_id = orientationObjectId;
        }

        /// <summary>
        /// Adds one object per transform, or one per transform per source object in object mode,
        /// and returns the new ids in creation order. That order is source-major, e.g. two sources
        /// with three transforms give ids for source 0 members 0–2, then source 1 members 0–2.
        /// RecreateTransformGroupData depends on this layout.
        /// </summary>
        public List<Guid> AddObjectsToDocument(HistoryRecord historyRecord, Curve curve, DriveReference drive, string paramsJson, List<Transform> transforms)
        {
            var added_guids = new List<Guid>();

            if (Document == null)
                return added_guids;

            if (transforms == null || transforms.Count == 0)
                return added_guids;

            // A fresh instance id tags every object from this call, so a later run can find this
            // array as a reference chain.
            Guid command_instance = Guid.NewGuid();
            string params_json = paramsJson;

            BeginCancelSession(Localization.LocalizeString("Creating array objects... Press ESC to cancel", 2360));
            bool cancelled = false;
            bool prior_redraw_enabled = Document.Views.RedrawEnabled;
            // Redraw is switched off during the adds and restored in the finally block. This also
            // happens on the early returns inside the try.
            Document.Views.RedrawEnabled = false;
            try
            {
                if (ModeSelectedIndex == 1)
                {
                    int definition_index = Document.InstanceDefinitions.InstanceDefinitionIndex(m_selected_block_id, true);
                    if (definition_index < 0)
                        return added_guids;

                    // Block instances start from document defaults, and take only the layer from
                    // m_attributes when it is set.
                    var default_attr = Document.CreateDefaultAttributes();
                    if (m_attributes != null)
                        default_attr.LayerIndex = m_attributes.LayerIndex;

                    for (int i = 0; i < transforms.Count; i++)
                    {
                        if (PollEscapeCancel()) { cancelled = true; break; }

                        var item_attr = BuildOutputAttributes(Guid.Empty, i, default_attr);

                        var user_data = new ArrayCurveAdvancedUserData
                        {
                            CommandInstance = command_instance,
                            ParametersJson = params_json,
                            CurveId = drive.Id,
                            CurveComponentsEncoded = drive.EncodeComponents(),
                            OrientationGeometryId = OrientationObjectId,
                            BlockDefinitionId = m_selected_block_id,
                            SourceObjectId = Guid.Empty,
                            WasBlockMode = true,
                            OriginalTransform = Transform.Identity,
                            SourceIndex = 0,
                            MemberIndex = i
                        };
                        item_attr.UserData.Add(user_data);

                        // SelfId can only be known once the object exists. It is written into the
                        // user data afterwards, and ModifyAttributes then applies the attributes
                        // carrying it.
                        Guid guid = Document.Objects.AddInstanceObject(
                            definition_index, transforms[i], item_attr, historyRecord, false);
                        if (guid != Guid.Empty)
                        {
                            user_data.SelfId = guid;
                            Document.Objects.ModifyAttributes(guid, item_attr, true);
                            added_guids.Add(guid);
                        }
                    }
                }
                else
                {
                    if (m_selected_rhino_objects == null || m_selected_rhino_objects.Length == 0)
                        return added_guids;

                    for (int i = 0; i < m_selected_rhino_objects.Length; i++)
                    {
                        var source_rh_obj = m_selected_rhino_objects[i];
                        var original_xform = Transform.Identity;
                        if (source_rh_obj is Rhino.DocObjects.InstanceObject instance_obj)
                            original_xform = instance_obj.InstanceXform;

                        // Each source's own attributes are the default for its copies, with groups
                        // cleared, visibility forced on and any earlier array user data removed.
                        var default_attr = source_rh_obj.Attributes?.Duplicate() ?? Document.CreateDefaultAttributes();
                        default_attr.RemoveFromAllGroups();
                        default_attr.Visible = true;
                        for (int j = default_attr.UserData.Count - 1; j >= 0; j--)
                        {
                            var ud = default_attr.UserData[j];
                            if (ud is ArrayCurveAdvancedUserData)
                                default_attr.UserData.Remove(ud);
                        }

                        // Shared per-source values for every member's user data. The baseline
                        // snapshots the source's attributes now, so ResolveEditAttributes can
                        // later tell which attributes a user changed on a copy.
                        var template_user_data = new ArrayCurveAdvancedUserData
                        {
                            CommandInstance = command_instance,
                            ParametersJson = params_json,
                            CurveId = drive.Id,
                            CurveComponentsEncoded = drive.EncodeComponents(),
                            OrientationGeometryId = OrientationObjectId,
                            BlockDefinitionId = Guid.Empty,
                            SourceObjectId = source_rh_obj.Id,
                            WasBlockMode = false,
                            OriginalTransform = original_xform,
                            SourceIndex = i,
                            HasBaseline = true,
                            Baseline = ArrayCurveTrackedAttributes.From(source_rh_obj.Attributes)
                        };

                        for (int j = 0; j < transforms.Count; j++)
                        {
                            if (PollEscapeCancel()) { cancelled = true; break; }

                            Guid guid = Guid.Empty;
                            // Rigid mode copies the source with each transform, keeping the
                            // original. A failed copy is skipped without adding an id. Modes other
                            // than Rigid and Flow produce nothing here.
                            if (m_parameters.FlowMode == ArrayCurveDeformationMode.Rigid)
                            {
                                guid = Document.Objects.Transform(source_rh_obj.Id, transforms[j], false);
                                if (guid == Guid.Empty)
                                    continue;
                            }
                            else if (m_parameters.FlowMode != ArrayCurveDeformationMode.Flow)
                            {
                                continue;
                            }

                            added_guids.Add(guid);

                            var item_attr_for_output = BuildOutputAttributes(source_rh_obj.Id, j, default_attr);

                            // Every member gets its own user data object, copied field by field
                            // from the template, with its member index and its own id.
                            var output_user_data = new ArrayCurveAdvancedUserData
                            {
                                CommandInstance = template_user_data.CommandInstance,
                                ParametersJson = template_user_data.ParametersJson,
                                CurveId = template_user_data.CurveId,
                                CurveComponentsEncoded = template_user_data.CurveComponentsEncoded,
                                OrientationGeometryId = template_user_data.OrientationGeometryId,
                                BlockDefinitionId = template_user_data.BlockDefinitionId,
                                SourceObjectId = template_user_data.SourceObjectId,
                                WasBlockMode = template_user_data.WasBlockMode,
                                OriginalTransform = template_user_data.OriginalTransform,
                                SourceIndex = template_user_data.SourceIndex,
                                MemberIndex = j,
                                HasBaseline = template_user_data.HasBaseline,
                                Baseline = template_user_data.Baseline,
                                SelfId = guid
                            };
                            item_attr_for_output.UserData.Add(output_user_data);

                            // This replaces the copy's attributes, which were inherited from the
                            // source, with the built ones.
                            Document.Objects.ModifyAttributes(guid, item_attr_for_output, true);

                            var new_rh_obj = Document.Objects.FindId(guid);
                            if (new_rh_obj != null)
                            {
                                // History is attached only when a record exists and the source
                                // geometry type supports history.
                                if (historyRecord != null && ArrayCurveAdvancedCommand.IsHistorySupported(source_rh_obj.Geometry))
                                    new_rh_obj.SetHistory(historyRecord);
                            }
                        }

                        // The inner loop's cancel only leaves that loop, so the outer loop is
                        // stopped here as well.
                        if (cancelled)
                            break;
                    }
                }
            }
            finally
            {
                Document.Views.RedrawEnabled = prior_redraw_enabled;
                EndCancelSession();
            }

            if (added_guids.Count > 0)
            {
                if (ModeSelectedIndex == 0)
                {
                    // Per-member groups mirror the sources' groups, and only object mode has
                    // sources to mirror. Block members get only the whole-array group below.
                    RecreateTransformGroupData(m_selected_rhino_objects, added_guids, transforms.Count);
                }
                // All outputs of this call also go into one group together.
                Document.Groups.Add(added_guids);
            }

            if (cancelled)
            {
                // Reports how many objects were added against the transform count, so the user
                // sees how far a cancelled run got.
                RhinoApp.WriteLine(String.Format(
                    Localization.LocalizeString("Array stopped - {0} of {1} objects added", 3861),
                    added_guids.Count, transforms.Count));
            }

            return added_guids;
        }

        /// <summary>
        /// Returns a deformable duplicate of the geometry, never the input itself, or null for null
        /// input, block references and failed duplication. The flag is set when the returned
        /// geometry was already deformable or a MakeDeformable call succeeded on the way.
        /// </summary>
        public static Rhino.Geometry.GeometryBase EnsureDeformable(Rhino.Geometry.GeometryBase src, out bool made_deformable)
        {
            made_deformable = false;
            if (src == null)
                return null;
            if (src.ObjectType == Rhino.DocObjects.ObjectType.InstanceReference)
                return null;
            var duplicated_geometry = src.Duplicate();
            if (duplicated_geometry == null)
                return null;
            if (duplicated_geometry.IsDeformable)
            {
                made_deformable = true;
                return duplicated_geometry;
            }

            // MakeDeformable is tried on the duplicate first. The type-specific conversions below
            // run only when the duplicate is still not deformable.
            if (duplicated_geometry.MakeDeformable())
                made_deformable = true;
            if (duplicated_geometry.IsDeformable)
                return duplicated_geometry;

            if (duplicated_geometry.ObjectType == Rhino.DocObjects.ObjectType.Extrusion
                && duplicated_geometry is Rhino.Geometry.Extrusion extrusion)
            {
                // Extrusions are converted to a Brep. If the Brep cannot be made deformable, the
                // original duplicate is returned with the flag false.
                var brep = extrusion.ToBrep();
                made_deformable = brep.MakeDeformable();
                return made_deformable ? brep : duplicated_geometry;
            }

            // Curves are returned as NURBS even when they cannot be made deformable. The flag
            // changes here only when that conversion needed and passed MakeDeformable.
            if (duplicated_geometry is Rhino.Geometry.Curve curve)
            {
                var nurbs = curve.ToNurbsCurve();
                if (nurbs != null)
                {
                    if (!nurbs.IsDeformable && nurbs.MakeDeformable()) made_deformable = true;
                    return nurbs;
                }
                return duplicated_geometry;
            }

            if (duplicated_geometry is Rhino.Geometry.Surface surface)
            {
                var nurbs = surface.ToNurbsSurface();
                if (nurbs != null)
                {
                    if (!nurbs.IsDeformable && nurbs.MakeDeformable()) made_deformable = true;
                    return nurbs;
                }
                return duplicated_geometry;
            }

            // SubD is converted to a Brep, and the duplicate is returned only if that conversion
            // fails.
            if (duplicated_geometry is Rhino.Geometry.SubD subd)
            {
                var brep = subd.ToBrep();
                if (brep != null)
                {
                    if (!brep.IsDeformable && brep.MakeDeformable()) made_deformable = true;
                    return brep;
                }
                return duplicated_geometry;
            }

            return duplicated_geometry;
        }

        // Mode 0 only — every duplicated member gets a new group containing the corresponding member's counterpart across all source objects.
        private void RecreateTransformGroupData(Rhino.DocObjects.RhinoObject[] sourceObjects, List<Guid> transformedGuids, int transformCount)
        {
            if (Document == null)
                return;
            if (sourceObjects == null || sourceObjects.Length == 0)
                return;
            if (transformedGuids == null || transformedGuids.Count == 0)
                return;
            if (transformCount <= 0)
                return;

            // Reverse map builds in one source pass instead of nested-loop O(sources × sourcegroups × members).
            Dictionary<int, List<int>> reverseMap = null;
            // Builds a map from each source group id to the indices of the selected sources in
            // that group, e.g. sources 0 and 2 both in group 7 give 7 → [0, 2].
            for (int sourceIdx = 0; sourceIdx < sourceObjects.Length; sourceIdx++)
            {
                var obj = sourceObjects[sourceIdx];
                if (obj == null)
                    continue;
                var attrs = obj.Attributes;
                if (attrs == null)
                    continue;
                if (attrs.GroupCount <= 0)
                    continue;
                int[] groupIdList = obj.GetGroupList();
                if (groupIdList == null || groupIdList.Length == 0)
                    continue;

                // The map is created lazily, so it stays null when no source belongs to any group
                // and the method returns early.
                if (reverseMap == null)
                    reverseMap = new Dictionary<int, List<int>>(groupIdList.Length);

                for (int g = 0; g < groupIdList.Length; g++)
                {
                    int groupId = groupIdList[g];
                    if (!reverseMap.TryGetValue(groupId, out var members))
                    {
                        members = new List<int>(4);
                        reverseMap.Add(groupId, members);
                    }
                    members.Add(sourceIdx);
                }
            }

            if (reverseMap == null || reverseMap.Count == 0)
                return;

            // One new group per (source-group × member-index).
            foreach (var kvp in reverseMap)
            {
                var memberSources = kvp.Value;
                if (memberSources == null || memberSources.Count == 0)
                    continue;
                // For each group, member index m gets a new group holding every member source's
                // m-th output. With transformCount 4 and sources [0, 2], member 1 groups
                // transformedGuids[1] and [9].
                for (int memberIdx = 0; memberIdx < transformCount; memberIdx++)
                {
                    int newGroupId = Document.Groups.Add();
                    // A failed group add returns a negative index, and that member index is then
                    // left ungrouped.
                    if (newGroupId < 0)
                        continue;
                    for (int i = 0; i < memberSources.Count; i++)
                    {
                        // Follows the source-major layout from AddObjectsToDocument, where source
                        // s's m-th output sits at s × transformCount + m.
                        int resultIdx = memberSources[i] * transformCount + memberIdx;
                        // The unsigned compare rejects negative and too-large indices in one test,
                        // so ids missing after a cancel are skipped.
                        if ((uint)resultIdx >= (uint)transformedGuids.Count)
                            continue;
                        var guid = transformedGuids[resultIdx];
                        if (guid == Guid.Empty)
                            continue;
                        Document.Groups.AddToGroup(newGroupId, guid);
                    }
                }
            }
        }

        /// <summary>
        /// Asks for one or more objects, with group selection on, then replaces the selection and
        /// rebuilds the preview. It returns early without changes if the pick does not succeed.
        /// </summary>
        public void PickObject()
        {
            var go = new Rhino.Input.Custom.GetObject();
            go.SetCommandPrompt(Localization.LocalizeString("Select objects to array", 2705));
            go.GeometryFilter = ObjectType.AnyObject;
            go.GroupSelect = true;
            go.GetMultiple(1, 0);
            go.AcceptEnterWhenDone(true);
            go.SetCommandPrompt(string.Empty);
            if (go.CommandResult() != Result.Success)
                return;

            var selected_objects = new List<Rhino.DocObjects.RhinoObject>();
            for (int i = 0; i < go.ObjectCount; i++)
            {
                var rhino_object = go.Object(i).Object();
                if (rhino_object != null)
                    selected_objects.Add(rhino_object);
            }

            SelectedRhinoObjects = selected_objects.ToArray();
            // Preserved attributes are keyed by source id, so they are dropped when the sources
            // change.
            ClearPreservedAttributes();
            Document.Objects.UnselectAll();
            Document.Views.Redraw();
            RhinoApp.SetCommandPrompt(string.Empty);
            // Sizing from the geometry, when enabled, must run before the grips and the parameter
            // refresh so both see the new values.
            if (UseObjectSize)
                ApplyGeometrySizeToValues();
            CreateGrips();
            OnParametersChanged();
        }

        // Single source of truth: which objects the drive-object Get accepts.
        internal static void ConfigureDrivePathPick(Rhino.Input.Custom.GetObject go)
        {
            go.GeometryFilter =
                  ObjectType.Curve
                | ObjectType.SubD | ObjectType.MeshEdge;
            go.SubObjectSelect = true;
            go.SetCustomGeometryFilter((rhObject, geometry, ci) =>
            {
                if (ci.ComponentIndexType != ComponentIndexType.InvalidType)
                {
                    return ci.ComponentIndexType == ComponentIndexType.BrepEdge
                        || ci.ComponentIndexType == ComponentIndexType.MeshTopologyEdge
                        || ci.ComponentIndexType == ComponentIndexType.SubdEdge;
                }
                return geometry is Curve;
            });
        }

        /// <summary>
        /// Adds the AutoChainEdges option, starting from s_auto_chain, and returns the toggle so
        /// the caller can read its current value after the pick.
        /// </summary>
        internal static Rhino.Input.Custom.OptionToggle AddAutoChainToggle(Rhino.Input.Custom.GetObject go)
        {
            var toggle = new Rhino.Input.Custom.OptionToggle(s_auto_chain,
                Localization.LocalizeCommandOptionValue("Off", 4066),
                Localization.LocalizeCommandOptionValue("On", 4067));
            go.AddOptionToggle(Localization.LocalizeCommandOptionName("AutoChainEdges", 4065), ref toggle);
            return toggle;
        }
    }
}
