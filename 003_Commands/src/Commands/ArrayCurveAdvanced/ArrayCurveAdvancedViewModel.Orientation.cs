/*
 * Keeps the array preview and orientation state in step with the user's picks and the source
 * geometry's size. UpdateConduit sends the conduit one transform list for the selected objects or
 * block definition, plus extra lists built by running the same span on each additional target
 * curve with the start and end locations saved and restored. ApplyGeometrySizeToValues resets the
 * per-axis sizes from the source bounding box and rescales spacing, while CreatePreviewMesh and
 * ExtractMesh flatten objects and nested blocks into one display mesh. Picking an orientation
 * object either stores a plain reference or, for an existing array, loads that array's drive curve
 * and its stored parameters. Projected-width helpers and a cached grip frame place the grips, and
 * the last helpers choose angle precision, angle step and a value popup for dragging.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Newtonsoft.Json;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.ArrayCurveAdvanced
{
    public partial class ArrayCurveAdvancedViewModel : ViewModel
    {
        #region Properties

        public ArrayCurveAdvancedConduit Conduit { get; }
        /// <summary>
        /// Returns without any change when the conduit, document or target curve is missing. Mode
        /// index 0 previews the selected objects and any other index previews the block definition
        /// found by m_selected_block_id. A missing source clears the extra transform sets, disables
        /// the conduit and redraws. This method never sets Enabled to true; that happens in
        /// SelectOrientationGeometry.
        /// </summary>
        private void UpdateConduit()
        {
            if (Conduit == null || Document == null || TargetCurve == null)
            {
                return;
            }

            // GripTransforms is read once, so both branches receive the same list for the primary
            // curve.
            var tfs = GripTransforms;

            if (ModeSelectedIndex == 0)
            {
                if (m_selected_rhino_objects == null || m_selected_rhino_objects.Length == 0)
                {
                    Conduit.SetAdditionalTransformSets(null);
                    Conduit.Enabled = false;
                    Document.Views.Redraw();
                    return;
                }

                // Build preview when empty or pointing at an invalid mesh.
                if (Conduit.PreviewObject == null || !Conduit.PreviewObject.IsValid)
                {
                    // Only a null or invalid mesh is rebuilt here, so a valid preview mesh is kept
                    // across calls. Passing null as the block id makes CreatePreviewMesh read the
                    // object array.
                    Conduit.PreviewObject = CreatePreviewMesh(Document, m_selected_rhino_objects, null);
                }

                Conduit.UpdateObjects(m_selected_rhino_objects, tfs);
            }
            else
            {
                // If the id matches no definition, the branch below clears and disables the
                // preview rather than drawing an empty block.
                var def = Document.InstanceDefinitions.FindId(m_selected_block_id);
                if (def == null)
                {
                    Conduit.SetAdditionalTransformSets(null);
                    Conduit.Enabled = false;
                    Document.Views.Redraw();
                    return;
                }

                Conduit.UpdateBlocks(def, tfs);
            }

            // Additional replicas for rail-driven sweep
            Conduit.SetAdditionalTransformSets(ComputeAdditionalTransformSets());
            
        }

        /// <summary>
        /// Returns an empty list, never null, when there are no additional drives. Each
        /// non-reversed curve from EnumerateTargetCurves gets the primary span's fractions mapped
        /// onto it. A curve whose transforms come back null or empty adds nothing, so the result
        /// can hold fewer lists than there are curves.
        /// </summary>
        private List<List<Transform>> ComputeAdditionalTransformSets()
        {
            var sets = new List<List<Transform>>();

            if (m_additional_target_drives.Count == 0)
            {
                return sets;
            }

            // The fractions are read before the loop starts to change m_parameters, so every curve
            // uses the primary curve's span and not one left by an earlier curve.
            var (fracMin, fracMax) = PrimarySpanFractions();

            // ApplySpanFractionToCurve writes the start and end locations into the shared
            // m_parameters. The finally block puts them back even if ComputeTransforms throws, so
            // the primary array never keeps the last extra curve's span.
            double savedStart = m_parameters.StartLocation;
            double savedEnd = m_parameters.EndLocation;

            try
            {
                foreach (var (curve, drive, reversed) in EnumerateTargetCurves())
                {
                    // Entries marked reversed produce no replica set.
                    if (reversed)
                    {
                        continue;
                    }

                    ApplySpanFractionToCurve(m_parameters, curve, fracMin, fracMax);

                    // The second argument is null here. The result depends on the start and end
                    // locations that were rewritten just above.
                    var tfs = ComputeTransforms(curve, null);
                    if (tfs != null && tfs.Count > 0)
                    {
                        sets.Add(tfs);
                    }
                }
            }
            finally
            {
                m_parameters.StartLocation = savedStart;
                m_parameters.EndLocation = savedEnd;
            }

            return sets;
        }

        public ArrayCurveAdvancedParameters Parameters => m_parameters;
        public ArrayCurveAdvancedParameters EditEntryParameters => m_edit_entry_parameters;
        public string ObjectCountLabel
        {
            get => m_object_count_label;
            set => SetProperty(value, ref m_object_count_label);
        }

        #endregion Properties

        /// <summary>
        /// Does nothing when all three bounding-box extents are at or below ZeroTolerance.
        /// Otherwise it sets every axis's start, mid and end to the box extent, which removes any
        /// size grading. It then raises change notifications, rescales spacing in count mode, and
        /// may raise spacing for a footprint of about zero.
        /// </summary>
        private void ApplyGeometrySizeToValues()
        {
            if (m_box_x <= RhinoMath.ZeroTolerance && m_box_y <= RhinoMath.ZeroTolerance && m_box_z <= RhinoMath.ZeroTolerance)
            {
                return;
            }

            // The floor is m_min_value, raised to the larger of the model tolerance and ten times
            // ZeroTolerance when that is bigger. Example: with a model tolerance of 0.01 and a
            // smaller m_min_value, a flat box with y = 0 gets ySize 0.01.
            double minSize = m_min_value;
            if (Document != null)
            {
                double modelTol = Document.ModelAbsoluteTolerance;
                if (RhinoMath.IsValidDouble(modelTol))
                {
                    double axisFloor = Math.Max(modelTol, RhinoMath.ZeroTolerance * 10.0);
                    if (axisFloor > minSize)
                    {
                        minSize = axisFloor;
                    }
                }
            }

            double xSize = Math.Max(m_box_x, minSize);
            double ySize = Math.Max(m_box_y, minSize);
            double zSize = Math.Max(m_box_z, minSize);

            // Old spacing-per-unit in Y-size units.
            var oldY0 = m_parameters.Y.Start;
            // This must be read before Y.Start is overwritten below, because count mode stores
            // spacing as a ratio to the old Y start. Example: spacing 5 with an old Y start of 2
            // gives a ratio of 2.5. An old Y start of about zero gives a ratio of 0.
            double oldSpacing;
            if (m_spacing_mode)
            {
                // Spacing mode: read the user's spacing as-is, untouched by size changes.
                oldSpacing = m_parameters.Spacing;
            }
            else
            {
                // Count mode: convert to spacing-per-unit-of-Y-size for proportional scaling.
                oldSpacing = oldY0 > RhinoMath.ZeroTolerance ? m_parameters.Spacing / oldY0 : 0.0;
            }

            // Setting start, mid and end to one value makes each axis uniform, so earlier mid and
            // end grading is lost.
            m_parameters.Y.Start = ySize;
            m_parameters.Y.End = ySize;
            m_parameters.Y.Mid = ySize;

            m_parameters.X.Start = xSize;
            m_parameters.X.End = xSize;
            m_parameters.X.Mid = xSize;

            m_parameters.Z.Start = zSize;
            m_parameters.Z.End = zSize;
            m_parameters.Z.Mid = zSize;

            // The sizes were written straight to m_parameters and not through the bound
            // properties, so every dependent enable flag, toggle and size value is announced here
            // for the UI to refresh.
            RaisePropertyChanged(nameof(YEnableStartSizeControls));
            RaisePropertyChanged(nameof(YEnableMidSizeControls));
            RaisePropertyChanged(nameof(YEnableEndSizeControls));
            RaisePropertyChanged(nameof(YEnableMidSizeControls));
            RaisePropertyChanged(nameof(XEnableMidSizeControls));
            RaisePropertyChanged(nameof(ZEnableMidSizeControls));
            RaisePropertyChanged(nameof(YEnableEndSizeControls));
            RaisePropertyChanged(nameof(XEnableEndSizeControls));
            RaisePropertyChanged(nameof(ZEnableEndSizeControls));

            RaisePropertyChanged(nameof(YUseStartSize));
            RaisePropertyChanged(nameof(XUseStartSize));
            RaisePropertyChanged(nameof(ZUseStartSize));

            RaisePropertyChanged(nameof(YStartSize));
            RaisePropertyChanged(nameof(YMidSize));
            RaisePropertyChanged(nameof(YEndSize));

            RaisePropertyChanged(nameof(XStartSize));
            RaisePropertyChanged(nameof(XMidSize));
            RaisePropertyChanged(nameof(XEndSize));

            RaisePropertyChanged(nameof(ZStartSize));
            RaisePropertyChanged(nameof(ZMidSize));
            RaisePropertyChanged(nameof(ZEndSize));

            RaisePropertyChanged(nameof(YEndEnabled));
            RaisePropertyChanged(nameof(YMidEnabled));

            // Re-derive mode-specific values from preserved per-unit ratios.
            // On first geometry arrival keep user leftovers verbatim.
            if (m_has_seen_geometry)
            {
                // Runs only after geometry has been seen once. It goes through the Spacing
                // property, not the parameter field.
                if (m_spacing_mode)
                {
                    // Spacing is in world space — leave it alone.
                    Spacing = oldSpacing;
                }
                else
                {
                    // Example: a ratio of 2.5 with a new Y size of 4 gives spacing 10, so the gaps
                    // grow in proportion to the object.
                    Spacing = oldSpacing * ySize;
                }
            }

            // Geometry just resolved with no count yet — push spacing up only when first footprint was basically zero.
            if (!m_applying_edits && m_parameters.ObjectCount <= 0 && TargetCurve != null)
            {
                // Uses the full yaw, pitch and roll projection along the curve's travel direction
                // whatever the alignment modes are. A width of at most 1e-4 means the first object
                // has almost no footprint along the curve.
                var dir = ArrayCurveAdvanced.CurveTravelDirection(TargetCurve, ObjectPivot, m_parameters);
                double firstW = ProjectedWidthOnCurveAxis(
                    RotationDegrees, PitchDegrees, RollDegrees,
                    UseRotationSpacing, YStartSize, m_box_x, m_box_y, m_box_z, dir);
                if (firstW <= 1e-4)
                {
                    // Example: a curve 200 long with width 0 gives a minimum of 2, so a spacing of
                    // 0.5 is raised to 2. A spacing already at or above the minimum stays as it
                    // is.
                    double minSpacing = TargetCurve.GetLength() / 100.0 - firstW;
                    if (m_parameters.Spacing < minSpacing)
                        m_parameters.Spacing = minSpacing;
                }
            }

            // Set on every call that gets past the zero-size check, so only the first such call
            // skips the spacing rescale.
            m_has_seen_geometry = true;
        }

        /// <summary>
        /// Always returns a mesh, which is empty when nothing can be meshed or the definition id is
        /// not found. A block id with a value takes precedence and the object array is then
        /// ignored. PreviewContainsNonMeshingObjects is reset first, then set when any object holds
        /// a valid curve or point, also inside nested blocks. In the object-array path it is also
        /// set when an object yields no mesh.
        /// </summary>
        public Mesh CreatePreviewMesh(
            RhinoDoc doc,
            RhinoObject[] objects,
            Guid? blockDefinitionId = null)
        {
            Conduit.PreviewContainsNonMeshingObjects = false;
            var previewMesh = new Mesh();
            if (blockDefinitionId.HasValue)
            {
                var def = doc.InstanceDefinitions.FindId(blockDefinitionId.Value);
                if (def != null)
                {
                    // In this block path an object that yields no mesh does not set the
                    // non-meshing flag; only a curve or point does.
                    foreach (var obj in def.GetObjects())
                    {
                        if (!Conduit.PreviewContainsNonMeshingObjects
                            && HasCurveRecursive(obj))
                        {
                            Conduit.PreviewContainsNonMeshingObjects = true;
                        }
                        Mesh mesh = ExtractMesh(obj);
                        if (mesh != null)
                        {
                            previewMesh.Append(mesh);
                        }
                    }
                }
            }
            else if (objects != null)
            {
                foreach (var obj in objects)
                {
                    if (!Conduit.PreviewContainsNonMeshingObjects
                        && HasCurveRecursive(obj))
                    {
                        Conduit.PreviewContainsNonMeshingObjects = true;
                    }
                    Mesh mesh = ExtractMesh(obj);
                    if (mesh != null)
                    {
                        previewMesh.Append(mesh);
                    }
                    else if (!Conduit.PreviewContainsNonMeshingObjects)
                    {
                        Conduit.PreviewContainsNonMeshingObjects = true;
                    }
                }
            }
            return previewMesh;
        }

        /// <summary>
        /// Depth-first search that stops at the first valid curve or point. Instances recurse into
        /// their definition's objects. An instance with no definition, and any other geometry type,
        /// counts as false.
        /// </summary>
        private static bool HasCurveRecursive(Rhino.DocObjects.RhinoObject obj)
        {
            if (obj == null)
            {
                return false;
            }
            if (obj is Rhino.DocObjects.InstanceObject inst)
            {
                var children = inst.InstanceDefinition?.GetObjects();
                if (children == null)
                {
                    return false;
                }
                foreach (var child in children)
                {
                    if (HasCurveRecursive(child))
                    {
                        return true;
                    }
                }
                return false;
            }
            if (obj.Geometry is Rhino.Geometry.Curve crv)
            {
                return crv.IsValid;
            }
            if (obj.Geometry is Rhino.Geometry.Point pt)
            {
                return pt.IsValid;
            }
            return false;
        }

        /// <summary>
        /// Returns null for null or non-meshable objects. Instances return a possibly empty mesh
        /// built from their children. Each child mesh is already in its own instance's space before
        /// this instance's InstanceXform is applied, so nested placements add up. Example: B moved
        /// by (5,0,0) inside A, and A placed at (10,0,0), ends up at (15,0,0).
        /// </summary>
        private static Mesh ExtractMesh(RhinoObject obj)
        {
            if (obj == null)
            {
                return null;
            }
            // Nested instances: bake child defn objects with this instance's xform
            if (obj is InstanceObject inst)
            {
                var childDef = inst.InstanceDefinition;
                if (childDef == null)
                {
                    return null;
                }
                var baked = new Mesh();
                foreach (var child in childDef.GetObjects())
                {
                    var childMesh = ExtractMesh(child);
                    if (childMesh != null)
                    {
                        childMesh.Transform(inst.InstanceXform);
                        baked.Append(childMesh);
                    }
                }
                return baked;
            }
            // This check comes after the instance branch, so block instances are baked from their
            // children and never tested for meshability themselves.
            if (!obj.IsMeshable(MeshType.Any))
            {
                return null;
            }
            // Keep extrusions solid - rebuild from Brep each call.
            if (obj.Geometry is Extrusion extrusion)
            {
                // Extrusions are turned into a Brep and meshed with minimal parameters on every
                // call, without reading any cached render mesh.
                var extrBrep = extrusion.ToBrep();
                if (extrBrep == null)
                {
                    return null;
                }
                var solidMeshes = Mesh.CreateFromBrep(extrBrep, MeshingParameters.Minimal);
                if (solidMeshes == null || solidMeshes.Length == 0)
                {
                    return null;
                }
                var combinedSolid = new Mesh();
                foreach (var sm in solidMeshes)
                {
                    combinedSolid.Append(sm);
                }
                return combinedSolid;
            }
            // If the object has no render meshes, it is asked to create them with minimal
            // parameters and they are read again. When that still gives nothing, the object
            // contributes nothing.
            var meshes = obj.GetMeshes(MeshType.Render);
            if (meshes == null || meshes.Length == 0)
            {
                obj.CreateMeshes(MeshType.Render, MeshingParameters.Minimal, true);
                meshes = obj.GetMeshes(MeshType.Render);
            }
            if (meshes == null || meshes.Length == 0)
            {
                return null;
            }
            var combined = new Mesh();
            foreach (var m in meshes)
            {
                combined.Append(m);
            }
            return combined;
        }

        #region Selection & GUI

        /// <summary>
        /// Clears the cached orientation geometry first, so a cancelled pick leaves it null. In
        /// BetweenExisting mode, only objects with array user data that has a non-empty command
        /// instance can be picked. Their SelfId must also be empty or equal their own id, so an
        /// object whose stored SelfId names a different object is rejected.
        /// </summary>
        public void SelectOrientationGeometry()
        {
            m_orientation_geometry = null;

            var go = new Rhino.Input.Custom.GetObject();
            bool betweenPick = m_parameters.OrientationMode == ArrayCurveOrientationMode.BetweenExisting;
            go.SetCommandPrompt(betweenPick
                ? Rhino.UI.Localization.LocalizeString("Select an existing array to fill between", 4069)
                : Rhino.UI.Localization.LocalizeString("Select object to orient to", 2841));
            go.GeometryFilter = Rhino.DocObjects.ObjectType.Point | Rhino.DocObjects.ObjectType.Curve | Rhino.DocObjects.ObjectType.Surface | Rhino.DocObjects.ObjectType.Brep | Rhino.DocObjects.ObjectType.Mesh | Rhino.DocObjects.ObjectType.InstanceReference | Rhino.DocObjects.ObjectType.SubD;
            if (betweenPick)
            {
                go.SetCustomGeometryFilter((rhObject, geometry, componentIndex) =>
                {
                    var userdata = ArrayCurveAdvancedUserData.TryGet(rhObject);
                    return userdata != null
                        && userdata.CommandInstance != Guid.Empty
                        && (userdata.SelfId == Guid.Empty || userdata.SelfId == rhObject.Id);
                });
            }
            // Exactly one object is required; any result other than an object returns early.
            go.GetMultiple(1, 1);

            if (go.Result() != Rhino.Input.GetResult.Object)
            {
                return;
            }

            if (!Conduit.Enabled)
            {
                Conduit.Enabled = true;
            }

            // The conduit is enabled before the pick is applied, so the following redraw can show
            // the preview.
            ApplyOrientationPick(go.Object(0).Object());
        }

        /// <summary>
        /// A null object only clears OrientationObjectId, with no redraw or parameter update. An
        /// object that carries array user data with a curve id takes the between path when its
        /// stored drive curve still resolves. Otherwise the object becomes a plain orientation
        /// target. Both paths set the id before GetOrientationObject, which reads it.
        /// </summary>
        public void ApplyOrientationPick(Rhino.DocObjects.RhinoObject ro)
        {
            if (ro == null)
            {
                OrientationObjectId = System.Guid.Empty;
                return;
            }

            var pickUserData = ArrayCurveAdvancedUserData.TryGet(ro);
            if (pickUserData != null
                && pickUserData.CommandInstance != System.Guid.Empty
                && pickUserData.CurveId != System.Guid.Empty)
            {
                var drive = new DriveReference(
                    pickUserData.CurveId,
                    DriveReference.DecodeComponents(pickUserData.CurveComponentsEncoded));
                // If the stored curve can no longer be resolved, the pick falls through and is
                // treated as an ordinary orientation object.
                if (drive.ResolveCurve(Document) != null)
                {
                    m_between_reference_instance = pickUserData.CommandInstance;
                    OrientationObjectId = ro.Id;
                    OrientationSelectedIndex = 5;
                    GetOrientationObject();
                    ApplyDrivePath(drive, false);
                    // The stored JSON is turned back into parameters and used only to seed
                    // alignment, scale mode and grading ratios, after the drive path has been
                    // applied.
                    SeedBetweenDefaultsFromReference(
                        ArrayCurveAdvancedParametersJson.Deserialize(pickUserData.ParametersJson));

                    Document.Objects.UnselectAll();
                    Document.Views.Redraw();
                    OnParametersChanged();
                    return;
                }
            }

            m_between_reference_instance = System.Guid.Empty;
            OrientationSelectedIndex = 2;
            OrientationObjectId = ro.Id;
            GetOrientationObject();
            Document.Objects.UnselectAll();
            Document.Views.Redraw();
            OnParametersChanged();
        }

        /// <summary>
        /// Does nothing for a null reference. Alignment is written both to m_parameters and to the
        /// UI index fields, and the index properties are raised afterwards. CreateGrips runs last
        /// so the grips match the newly graded sizes.
        /// </summary>
        private void SeedBetweenDefaultsFromReference(ArrayCurveAdvancedParameters reference)
        {
            if (reference == null)
            {
                return;
            }

            // Seed target defaults so the user starts from the prior array's look.
            m_parameters.VerticalAlignment = reference.VerticalAlignment;
            m_parameters.HorizontalAlignment = reference.HorizontalAlignment;
            m_vertical_alignment_selected_index = ArrayCurveAlignmentHelpers.VerticalToUiIndex(reference.VerticalAlignment);
            m_horizontal_alignment_selected_index = ArrayCurveAlignmentHelpers.HorizontalToUiIndex(reference.HorizontalAlignment);
            m_parameters.ScaleMode = reference.ScaleMode;

            // Per-axis size grading. Scale relative to ratios, not absolute end values,
            // so the target's Y-start isn't pinned to the source.
            SeedAxisGrading(m_parameters.X, reference.X);
            SeedAxisGrading(m_parameters.Y, reference.Y);
            SeedAxisGrading(m_parameters.Z, reference.Z);

            RaisePropertyChanged(nameof(VerticalAlignmentSelectedIndex));
            RaisePropertyChanged(nameof(HorizontalAlignmentSelectedIndex));
            RaisePropertyChanged(nameof(ScaleMode));

            string[] gradingProperties = new[]
            {
                nameof(XStartSize), nameof(XMidSize), nameof(XEndSize), nameof(XUseMidSize), nameof(XUseEndSize),
                nameof(YStartSize), nameof(YMidSize), nameof(YEndSize), nameof(YUseMidSize), nameof(YUseEndSize), nameof(YMidEnabled), nameof(YEndEnabled),
                nameof(ZStartSize), nameof(ZMidSize), nameof(ZEndSize), nameof(ZUseMidSize), nameof(ZUseEndSize)
            };
            foreach (var prop in gradingProperties)
            {
                RaisePropertyChanged(prop);
            }

            CreateGrips();
        }

        /// <summary>
        /// Keeps the target's own start size and copies the reference's mid and end only as ratios
        /// to its start. Example: a reference of 2, 3 and 4 gives ratios 1.5 and 2, so a target
        /// start of 10 becomes 10, 15 and 20. A reference start of about zero gives ratio 1, so mid
        /// and end equal the target start. The enabled flags are copied as they are.
        /// </summary>
        private static void SeedAxisGrading(ArrayCurveAxisSize target, ArrayCurveAxisSize reference)
        {
            const double eps = RhinoMath.ZeroTolerance;
            double targetStart = target.Start;
            double midRatio = Math.Abs(reference.Start) > eps ? reference.Mid / reference.Start : 1.0;
            double endRatio = Math.Abs(reference.Start) > eps ? reference.End / reference.Start : 1.0;

            target.MidEnabled = reference.MidEnabled;
            target.EndEnabled = reference.EndEnabled;
            target.Mid = targetStart * midRatio;
            target.End = targetStart * endRatio;
        }

        /// <summary>
        /// Scans every document object and returns OrientationGeometryId from the first one whose
        /// user data has the remembered command instance and a matching or empty SelfId. Returns
        /// Guid.Empty when there is no document, no remembered instance or no match. The cost grows
        /// with the object count on each call.
        /// </summary>
        private Guid ResolveBetweenOrientationObjectId()
        {
            if (Document == null || m_between_reference_instance == Guid.Empty)
            {
                return Guid.Empty;
            }

            foreach (var obj in Document.Objects.GetObjectList(Rhino.DocObjects.ObjectType.AnyObject))
            {
                var userdata = ArrayCurveAdvancedUserData.TryGet(obj);
                if (userdata != null
                    && userdata.CommandInstance == m_between_reference_instance
                    && (userdata.SelfId == Guid.Empty || userdata.SelfId == obj.Id))
                {
                    return userdata.OrientationGeometryId;
                }
            }

            return Guid.Empty;
        }

        /// <summary>
        /// In BetweenExisting mode the id comes from the referenced array and is also kept in
        /// m_between_orient_object_id; in other modes that field is cleared. An id that is not
        /// found leaves the geometry null. SubD is converted to a mesh and Breps use their joined
        /// render meshes. Other types are stored as their raw geometry.
        /// </summary>
        private void GetOrientationObject()
        {
            bool betweenPath = m_parameters.OrientationMode == ArrayCurveOrientationMode.BetweenExisting;
            Guid resolvedId = betweenPath ? ResolveBetweenOrientationObjectId() : OrientationObjectId;
            m_between_orient_object_id = betweenPath ? resolvedId : Guid.Empty;

            var obj = Document.Objects.Find(resolvedId);

            if (obj == null)
            {
                m_orientation_geometry = null;
                return;
            }

            if (obj.ObjectType == ObjectType.SubD)
            {
                Mesh mesh = Mesh.CreateFromSubD(obj.Geometry as SubD);
                m_orientation_geometry = mesh;
                return;
            }

            else if (obj.ObjectType == ObjectType.Brep)
            {
                // Quality render meshes are created only when the Brep has no mesh of any type. If
                // non-render meshes exist but no render mesh does, the fallback below keeps the
                // Brep itself.
                var meshes = obj.GetMeshes(MeshType.Any);
                if (meshes == null || meshes.Length == 0)
                {
                    obj.CreateMeshes(MeshType.Render, MeshingParameters.QualityRenderMesh, false);
                }

                meshes = obj.GetMeshes(MeshType.Render);
                if (meshes != null && meshes.Length > 0)
                {
                    Mesh mesh = new Mesh();
                    foreach (var m in meshes)
                    {
                        mesh.Append(m);
                    }
                    m_orientation_geometry = mesh;
                    return;
                }
                else
                {
                    m_orientation_geometry = obj.Geometry;
                }
            }

            else
            {
                m_orientation_geometry = obj.Geometry;
            }
        }
        /// <summary>
        /// Rotated bbox footprint along Y/long: sizeY * (|raw_w| |cos r| + |raw_h| |sin r|) / |raw_h|.
        /// </summary>
        private static double ComputeProjectedWidth(
            double rotationDegrees,
            double sizeY,
            double rawW,
            double rawH)
        {
            // With no raw height the size cannot be scaled, so sizeY is returned as it is.
            if (Math.Abs(rawH) <= RhinoMath.ZeroTolerance)
            {
                return sizeY;
            }
            // Scales the raw footprint so its height equals sizeY, then measures the rotated
            // rectangle. Example: sizeY 2, rawW 4 and rawH 1 give w 8 and h 2. At 0° the width is
            // 8, at 90° it is 2, and at 45° it is about 7.07.
            double k = sizeY / Math.Abs(rawH);
            double w = Math.Abs(rawW) * k;
            double h = Math.Abs(rawH) * k;
            double radians = RhinoMath.ToRadians(rotationDegrees);
            return Math.Abs(w * Math.Cos(radians)) + Math.Abs(h * Math.Sin(radians));
        }

        /// <summary>
        /// When either alignment mode is InPlace, the full 3D projection onto forwardAxis is used.
        /// Otherwise the planar formula is used and forwardAxis is ignored. The yaw is 0 when
        /// rotation spacing is off, so the width is the X extent scaled to the Y start size.
        /// </summary>
        private double FirstObjectWidthAlongCurve(Vector3d forwardAxis)
        {
            double yawForWidth = UseRotationSpacing ? RotationDegrees : 0.0;

            bool usesFullRotation =
                m_parameters.VerticalAlignment == ArrayCurveVerticalAlignmentMode.InPlace ||
                m_parameters.HorizontalAlignment == ArrayCurveHorizontalAlignmentMode.InPlace;

            if (usesFullRotation)
            {
                return ProjectedWidthOnCurveAxis(
                    RotationDegrees, PitchDegrees, RollDegrees,
                    UseRotationSpacing, YStartSize, m_box_x, m_box_y, m_box_z, forwardAxis);
            }

            return ComputeProjectedWidth(yawForWidth, YStartSize, m_box_x, m_box_y);
        }

        /// <summary>
        /// Footprint of the box along the travel direction after yaw → pitch → roll rotation.
        /// </summary>
        private static double ProjectedWidthOnCurveAxis(
            double yawDeg, double pitchDeg, double rollDeg,
            bool useRotationSpacing, double sizeY,
            double rawX, double rawY, double rawZ,
            Vector3d travelDir)
        {
            // All three extents are scaled by one factor so that the Y extent equals sizeY.
            // Example: raw (1,2,3) with sizeY 4 gives (2,4,6). A raw Y of about zero leaves the
            // extents unscaled.
            double x0 = Math.Abs(rawX);
            double y0 = Math.Abs(rawY);
            double z0 = Math.Abs(rawZ);

            if (Math.Abs(rawY) > RhinoMath.ZeroTolerance)
            {
                double k = sizeY / Math.Abs(rawY);
                x0 *= k;
                y0 *= k;
                z0 *= k;
            }

            Vector3d dir = travelDir;
            // A zero-length travel direction falls back to the world X axis.
            if (!dir.Unitize())
            {
                dir = Vector3d.XAxis;
            }

            // Example for the unrotated case: extents (2,4,6) with dir (0.6,0.8,0) give 1.2 + 3.2
            // = 4.4.
            if (!useRotationSpacing)
            {
                // axial box projection onto dir: x|dir_x| + y|dir_y| + z|dir_z|
                return Math.Abs(dir.X) * x0 + Math.Abs(dir.Y) * y0 + Math.Abs(dir.Z) * z0;
            }

            double yawRad   = RhinoMath.ToRadians(yawDeg);
            double pitchRad = RhinoMath.ToRadians(pitchDeg);
            double rollRad  = RhinoMath.ToRadians(rollDeg);

            // Each rotation is multiplied on the left: yaw about world Z, then pitch about the Y
            // axis after yaw, then roll about the X axis after yaw and pitch. Angles of about zero
            // are skipped, and the axis for the next step is still taken from the rotation so far.
            var rot = Transform.Identity;

            if (Math.Abs(yawRad) > RhinoMath.ZeroTolerance)
            {
                rot = Transform.Rotation(yawRad, Vector3d.ZAxis, Point3d.Origin) * rot;
            }

            var pitchAxis = rot * Vector3d.YAxis;

            if (Math.Abs(pitchRad) > RhinoMath.ZeroTolerance)
            {
                rot = Transform.Rotation(pitchRad, pitchAxis, Point3d.Origin) * rot;
            }

            var rollAxis = rot * Vector3d.XAxis;

            if (Math.Abs(rollRad) > RhinoMath.ZeroTolerance)
            {
                rot = Transform.Rotation(rollRad, rollAxis, Point3d.Origin) * rot;
            }

            var localX = Vector3d.XAxis; localX.Transform(rot);
            var localY = Vector3d.YAxis; localY.Transform(rot);
            var localZ = Vector3d.ZAxis; localZ.Transform(rot);

            // Rotated long-axis footprint = sum of rotated-basis components along travel.
            double ax = Math.Abs(Vector3d.Multiply(localX, dir));
            double ay = Math.Abs(Vector3d.Multiply(localY, dir));
            double az = Math.Abs(Vector3d.Multiply(localZ, dir));

            return ax * x0 + ay * y0 + az * z0;
        }

        /// <summary>
        /// Resolves the grip frame of the first object; cached while its inputs are unchanged.
        /// </summary>
        private bool BuildGripContext(
            System.Func<Rhino.Geometry.Transform> getTransform,
            out Point3d center,
            out Vector3d forwardAxis,
            out Line axisLine,
            out Point3d edge0,
            out double firstWidth)
        {
            center = Point3d.Unset;
            forwardAxis = Vector3d.Unset;
            axisLine = Line.Unset;
            edge0 = Point3d.Unset;
            firstWidth = 0.0;

            if (TargetCurve == null)
            {
                return false;
            }

            // A null delegate or an invalid transform falls back to identity, so the pivot is used
            // untransformed.
            var xform = Rhino.Geometry.Transform.Identity;
            if (getTransform != null)
            {
                xform = getTransform();
                if (!xform.IsValid)
                {
                    xform = Rhino.Geometry.Transform.Identity;
                }
            }

            bool reversed = StartLocation > EndLocation;
            double yawForWidth = UseRotationSpacing ? RotationDegrees : 0.0;
            // The key covers every input the frame depends on. An input left out of it would
            // return a stale cached frame when that input changes. The transform, pitch, roll, Z
            // extent, alignment modes and pivot are compared only through a combined hash.
            int inputsHash = xform.GetHashCode();
            // unchecked lets the multiply-add wrap on overflow instead of throwing in a checked
            // build.
            unchecked
            {
                inputsHash = inputsHash * 31 + PitchDegrees.GetHashCode();
                inputsHash = inputsHash * 31 + RollDegrees.GetHashCode();
                inputsHash = inputsHash * 31 + m_box_z.GetHashCode();
                inputsHash = inputsHash * 31 + m_parameters.VerticalAlignment.GetHashCode();
                inputsHash = inputsHash * 31 + m_parameters.HorizontalAlignment.GetHashCode();
                inputsHash = inputsHash * 31 + ObjectPivot.GetHashCode();
            }
            var key = new GripContextKey(inputsHash, YStartSize, yawForWidth,
                UseRotationSpacing, reversed, CurveId, m_box_x, m_box_y);

            if (m_gc_valid && m_gc_key.Equals(key))
            {
                var ctx = m_gc_value;
                center = ctx.Center;
                forwardAxis = ctx.ForwardAxis;
                axisLine = ctx.AxisLine;
                edge0 = ctx.Edge0;
                firstWidth = ctx.FirstWidth;
                return true;
            }

            // The pivot is moved by the object's transform before the closest point on the curve
            // is looked up, so the frame follows the first object's actual position.
            center = ObjectPivot;
            center.Transform(xform);

            if (!TargetCurve.ClosestPoint(center, out var grip_t))
            {
                return false;
            }

            forwardAxis = TargetCurve.TangentAt(grip_t);
            if (!forwardAxis.Unitize())
            {
                forwardAxis = Vector3d.XAxis;
            }

            // When start is past end the array runs backwards, so the forward axis is flipped to
            // point the way the array travels.
            if (reversed)
            {
                forwardAxis.Reverse();
            }

            firstWidth = FirstObjectWidthAlongCurve(forwardAxis);
            // A width of about zero is replaced by 1.0 so that edge0 still sits away from the
            // center.
            if (firstWidth <= RhinoMath.ZeroTolerance)
            {
                firstWidth = 1.0;
            }

            // Example: center at the origin, forward X and width 4 give edge0 at (2,0,0). The axis
            // line then runs from (-9998,0,0) to (10002,0,0).
            edge0 = center + forwardAxis * (firstWidth / 2.0);
            axisLine = new Line(edge0 - forwardAxis * 10000.0, edge0 + forwardAxis * 10000.0);

            m_gc_key = key;
            m_gc_value = new GripContextValue(center, forwardAxis, axisLine, edge0, firstWidth);
            m_gc_valid = true;
            return true;
        }

        /// <summary>
        /// Returns the fewest decimals, from 0 to 3, at which v is within 1e-6 of a whole value.
        /// Example: 12 gives 0, 12.5 gives 1 and 0.125 gives 3. 1/3 reaches the cap and gives 3.
        /// </summary>
        private static int DegreeDecimals(double v)
        {
            for (int d = 0; d <= 3; d++)
            {
                double scaled = v * Math.Pow(10.0, d);
                if (Math.Abs(scaled - Math.Round(scaled)) < 1e-6)
                {
                    return d;
                }
            }
            return 3;
        }

        /// <summary>
        /// Returns the first ladder entry for a null viewport or a radius of about zero. Otherwise
        /// it measures screen pixels per world unit at the anchor by projecting the anchor and the
        /// anchor plus one unit of camera X. It then keeps the last ladder entry, in ladder order,
        /// whose step times anglePx reaches minPx, or the first entry if none does.
        /// </summary>
        private static double AdaptiveAngleStep(
            Rhino.Display.RhinoViewport vp,
            Point3d anchor,
            double radius,
            double minPx)
        {
            if (vp == null || radius <= RhinoMath.ZeroTolerance)
            {
                return AngleStepLadder[0];
            }

            var xform = vp.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);
            var screenX = vp.CameraX;
            if (!screenX.Unitize())
            {
                screenX = Vector3d.XAxis;
            }
            var p0 = new Point3d(anchor);
            p0.Transform(xform);
            var p1 = new Point3d(anchor + screenX);
            p1.Transform(xform);
            double pxPerUnit = new Point2d(p0.X, p0.Y).DistanceTo(new Point2d(p1.X, p1.Y));
            // Example: 10 px per unit and radius 9 give anglePx = 10 × 18 / 360 = 0.5. With minPx
            // 4, a step of 5 gives 2.5 px and fails, while a step of 10 gives 5 px and passes.
            double anglePx = pxPerUnit * (radius * 2.0) / 360.0;

            double pick = AngleStepLadder[0];
            foreach (var s in AngleStepLadder)
            {
                if (anglePx * s >= minPx)
                {
                    pick = s;
                }
            }

            return pick;
        }

        /// <summary>
        /// Shows a value popup for the grip at the given viewport location.
        /// </summary>
        private void ShowGripValuePopup(
            MouseState mouse,
            Point3d location,
            IReadOnlyList<GripPopupInput> inputs)
        {
            if (inputs == null || inputs.Count == 0)
            {
                return;
            }

            var owner = RhinoEtoApp.MainWindowForDocument(mouse.View.Document);
            var popup = new GripValuePopup(owner, mouse.View.ActiveViewport, location, this, inputs);
            popup.Show();
        }
        #endregion Gizmo Support & Handlers
    }
}
