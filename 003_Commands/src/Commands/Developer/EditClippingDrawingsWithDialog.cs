/*
 * Lets the user re-edit the settings of an existing 2D clipping drawing that belongs to a clipping
 * plane. RunCommand loads a plug-in by id and accepts either a clipping plane or a block instance.
 * A block instance is resolved to its linked plane through SectionToolsCall, and the command
 * checks that the plane is registered and already has a layout. The plane's current settings are
 * copied into a SectionDialogData, which is edited either in SectionDialog (interactive) or in the
 * GetOptionsFromCommandLine loop (scripted). The results are written back, and the layout or only
 * its labels are refreshed, depending on which values changed.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.PlugIns;
using Rhino.UI;
using System;
using System.Reflection;

namespace Commands.Commands.Developer
{
    /// <summary>
    /// Rhino command whose whole flow lives in RunCommand, with two static helpers for the parent
    /// window and option-list indexes.
    /// </summary>
    public class EditClippingDrawingsWithDialog : Rhino.Commands.Command
    {
        public override string EnglishName
        {
            get { return LOC.COMMANDNAME("EditClippingDrawings"); }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Loading by fixed id runs before any SectionToolsCall use; if loading fails the
            // command stops with Cancel and touches nothing.
            if (!PlugIn.LoadPlugIn(new Guid("FBDB1D7F-8CFB-42C1-9858-87CB6315932C")))
            {
                RhinoApp.WriteLine(Localization.LocalizeString("SectionTools plugin is not loaded. Please load it first.", 3665));
                return Result.Cancel;
            }

            // Only clipping planes and block instances can be picked; the false argument means
            // pressing Enter is not accepted as an answer.
            var getObject = RhinoGet.GetOneObject(
                Localization.LocalizeString("Select a clipping plane or a clipping drawing", 3666),
                false,
                ObjectType.ClipPlane | ObjectType.InstanceReference,
                out ObjRef objRef);

            // A cancel or other non-success result from the pick is passed back unchanged.
            if (getObject != Result.Success)
                return getObject;

            if (objRef == null || objRef.Object() == null)
                return Result.Cancel;

            // Every path that continues past the branch below sets this to true, so UpdateLayout
            // near the end always receives true.
            bool isClippingPlane = false;
            var originalBBox = BoundingBox.Empty;

            // Check if selected object is a drawing block
            if (objRef.Object().ObjectType != ObjectType.ClipPlane)
            {
                // Try to find associated clipping plane
                Guid clippingId = SectionToolsCall.IsDrawingBlock(objRef);

                // IsDrawingBlock yields Guid.Empty when the picked instance is not linked to a
                // clipping plane, and that case falls to the else branch.
                if (clippingId != Guid.Empty)
                {
                    // The linked plane is looked up in the document object table by the returned
                    // id.
                    var planeObjRef = new ObjRef(doc.Objects.FindId(clippingId));
                    if (planeObjRef == null)
                    {
                        RhinoApp.WriteLine(Localization.LocalizeString("Cannot find the associated clipping plane for this drawing block.", 3667));
                        return Result.Cancel;
                    }

                    // Save original bbox extents for reference
                    originalBBox = objRef.Object().Geometry.GetBoundingBox(true);

                    // From here on objRef is the plane, not the block, so every read, write and
                    // update below targets the plane.
                    objRef = planeObjRef;
                    isClippingPlane = true;
                }
                else
                {
                    // A block instance with no linked plane ends the command here.
                    RhinoApp.WriteLine(Localization.LocalizeString("Cannot find the associated clipping plane for this drawing block.", 3668));
                    return Result.Cancel;
                }
            }
            else
            {
                // A directly picked clipping plane needs no lookup.
                isClippingPlane = true;
            }

            // Check if this is a SectionTools clipping plane
            if (!SectionToolsCall.IsSectionObject(objRef))
            {
                // Planes not registered with SectionToolsCall are rejected before any setting is
                // read.
                RhinoApp.WriteLine(Localization.LocalizeString("This clipping plane is not added to SectionTools table. Nothing needs to be done.", 3669));
                return Result.Cancel;
            }

            // Check if it has a layout
            if (!SectionToolsCall.IsLayout(objRef))
            {
                // Editing needs an existing drawing; without one the command stops and points to
                // the creating command.
                RhinoApp.WriteLine(Localization.LocalizeString("No 2D clipping drawing exists for this clipping plane. Please create one first using ClippingDrawings command.", 3670));
                return Result.Cancel;
            }

            // Read current settings from the clipping plane
            int propertyType = SectionToolsCall.GetPropertyType(objRef);
            // These locals are the before-editing snapshot: data gets copies of them, and the
            // change test after the write-back compares them with the edited data, so they must
            // stay unchanged.
            var hatch = SectionToolsCall.IsHatch(objRef);
            var surface = SectionToolsCall.IsSurface(objRef);
            var background = SectionToolsCall.IsBackground(objRef);
            var projection = SectionToolsCall.GetProjectionType(objRef);
            var hidden = SectionToolsCall.IsHidden(objRef);
            var tangent = SectionToolsCall.IsTangent(objRef);
            var silhouette = SectionToolsCall.IsSilhouette(objRef);
            var labelType = SectionToolsCall.GetlabelType(objRef);
            var labelOffset = SectionToolsCall.GetReferencePoint(objRef);

            // inPlace is also used after editing to detect a switch from in-place to placed
            // output, which triggers the placement prompt.
            var inPlace = SectionToolsCall.IsProjectInPlace(objRef);
            var autoUpdate = SectionToolsCall.IsAutoUpdate(objRef);
            var showLabel = SectionToolsCall.IsShowLabel(objRef);
            var outputCommon = SectionToolsCall.IsCommonLayout(objRef);

            var addAnnotations = SectionToolsCall.IsAnnotations(objRef);
            var annotationTypes = SectionToolsCall.GetAnnotationTypes(objRef);

            // This object carries the settings into the dialog or the command-line loop and back;
            // only its fields are written to the plane afterwards.
            var data = new SectionDialogData
            {
                InPlace = inPlace,
                AutoUpdate = autoUpdate,
                Projection = projection,
                ObjectProperties = propertyType,
                ReferencePoint = labelOffset,
                CreateSectionHatch = hatch,
                CreateSectionSurface = surface,
                AddBackground = background,
                BackgroundTangents = tangent,
                BackgroundHidden = hidden,
                BackgroundSceneSilhouette = silhouette,
                ShowLabel = showLabel,
                LabelType = labelType,
                OutputToCommon = outputCommon,
                AddAnnotations = addAnnotations,
                AnnotationTypes = annotationTypes
            };

            // The plane's geometry must be a ClippingPlaneSurface; its Plane feeds both the dialog
            // and the placement step.
            var cp = objRef.Geometry() as ClippingPlaneSurface;
            if (cp == null)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("Selected object is not a clipping plane surface.", 3671));
                return Result.Cancel;
            }
            // Plane is a struct, so this is a copy, and the axis flips made to a further copy
            // below leave it unchanged.
            var otherViewClippingPlane = cp.Plane;

            // Interactive runs show the dialog; any other run mode reads options from the command
            // line.
            if (mode == RunMode.Interactive)
            {
                // Show dialog
                var dialog = new SectionDialog(doc, data, otherViewClippingPlane, false);
                // Parent window comes from the helper below, which prefers a document-specific
                // window when one is available.
                var parentWindow = GetRhinoParentWindow(doc);

                dialog.ShowSemiModal(doc, parentWindow);

                // Any non-success dialog result cancels before anything is written to the plane.
                if (dialog.Result != Result.Success)
                {
                    return Result.Cancel;
                }
            }
            else
            {
                // Scriptable mode
                var scriptResult = GetOptionsFromCommandLine(doc, ref data);
                // A cancel from the command-line loop is returned as is, again before any write.
                if (scriptResult != Result.Success)
                {
                    return scriptResult;
                }
            }

            // Handle placement point change for it to be inside the clipping plane
            if (!data.InPlace & inPlace)
            {
                // Reached only when InPlace was on before editing and is off now; with two bools,
                // the non-short-circuit & gives the same result as &&. Null or empty corners skip
                // the prompt, but the settings below are still applied.
                var corners = SectionToolsCall.GetSectionCorners(objRef);
                if (corners != null && corners.Length > 0)
                {
                    // World-aligned box around the section corners, later flattened into the
                    // plane's own frame.
                    var bbox = new BoundingBox(corners);

                    // With no stored reference point, the box center is used, then snapped onto
                    // the clipping plane so the new frame's origin lies in it.
                    var refPoint = data.ReferencePoint == Point3d.Unset ? bbox.Center : data.ReferencePoint;
                    refPoint = otherViewClippingPlane.ClosestPoint(refPoint);

                    // Copy of the plane with Y and Z negated; X stays, and X cross -Y equals -Z,
                    // so the frame stays right-handed. UpdateEquation refreshes the plane equation
                    // after the axes and origin change.
                    var plane = otherViewClippingPlane;
                    plane.ZAxis = -plane.ZAxis;
                    plane.YAxis = -plane.YAxis;
                    plane.Origin = refPoint;
                    plane.UpdateEquation();

                    // Project bbox onto plane
                    var worldXY = Plane.WorldXY;
                    // PlaneToPlane maps the flipped frame onto world XY at the same origin, then
                    // PlanarProjection drops the depth. For example, a corner with local
                    // coordinates (2, 3, 5) ends at refPoint plus (2, 3, 0).
                    worldXY.Origin = refPoint;
                    bbox.Transform(Transform.PlaneToPlane(plane, worldXY));
                    bbox.Transform(Transform.PlanarProjection(worldXY));

                    // The getter receives the unflipped plane, the flattened box corners and the
                    // snapped reference point, and is disposed when the prompt ends.
                    using (var gp = new SectionRectangleGetPoint(otherViewClippingPlane, bbox.GetCorners(), refPoint))
                    {
                        gp.SetCommandPrompt(Localization.LocalizeString("Placement point", 3679));
                        gp.Get();

                        // The placement point is stored only on a successful get with a valid
                        // point; a cancel here keeps the old placement and still applies the
                        // settings below.
                        if (gp.CommandResult() == Result.Success)
                        {
                            if (gp.Point().IsValid)
                            {
                                SectionToolsCall.SetPlacementPoint(objRef, gp.Point());
                            }
                        }
                    }
                }
            }

            // Apply the options
            SectionToolsCall.SetPropertyType(objRef, data.ObjectProperties);
            // Every setting is written back whether it changed or not, and this happens before the
            // update decision so the refresh below uses the new values.
            SectionToolsCall.SetHatch(objRef, data.CreateSectionHatch);
            SectionToolsCall.SetSurface(objRef, data.CreateSectionSurface);
            SectionToolsCall.SetBackground(objRef, data.AddBackground);
            SectionToolsCall.SetProjectionType(objRef, data.Projection);
            SectionToolsCall.SetHidden(objRef, data.BackgroundHidden);
            SectionToolsCall.SetTangent(objRef, data.BackgroundTangents);
            SectionToolsCall.SetSilhouette(objRef, data.BackgroundSceneSilhouette);
            SectionToolsCall.SetLabelType(objRef, data.LabelType);
            SectionToolsCall.SetReferencePoint(objRef, data.ReferencePoint);
            SectionToolsCall.SetProjectInPlace(objRef, data.InPlace);
            SectionToolsCall.SetAutoUpdate(objRef, data.AutoUpdate);
            SectionToolsCall.SetShowLabel(objRef, data.ShowLabel);
            SectionToolsCall.SetCommonLayout(objRef, data.OutputToCommon);
            SectionToolsCall.SetAnnotations(objRef, data.AddAnnotations);
            SectionToolsCall.SetAnnotationTypes(objRef, data.AnnotationTypes);

            // Check if we need to update the layout
            // Only call UpdateLayout if something that affects geometry changed
            if (inPlace != data.InPlace ||
                propertyType != data.ObjectProperties ||
                addAnnotations != data.AddAnnotations || annotationTypes != data.AnnotationTypes ||
                hatch != data.CreateSectionHatch ||
                surface != data.CreateSectionSurface ||
                background != data.AddBackground ||
                projection != data.Projection ||
                hidden != data.BackgroundHidden ||
                tangent != data.BackgroundTangents ||
                silhouette != data.BackgroundSceneSilhouette ||
                labelOffset.DistanceTo(data.ReferencePoint) > doc.ModelAbsoluteTolerance ||
                outputCommon != data.OutputToCommon)
            {
                // A full layout update runs when any geometry-related value differs from the
                // snapshot. The reference point counts as changed only when it moved more than the
                // model absolute tolerance; for example, with tolerance 0.001 a move of 0.0005
                // does not count. LabelType, ShowLabel and AutoUpdate are not in this test.
                SectionToolsCall.UpdateLayout(objRef, isClippingPlane);
            }
            // Otherwise just update labels if they changed
            else if (labelType != data.LabelType || showLabel != data.ShowLabel)
            {
                // When only the label type or label visibility changed, only the labels are
                // refreshed. A change to AutoUpdate alone triggers neither refresh.
                SectionToolsCall.UpdateLabels(objRef, update: true);
            }

            return Result.Success;
        }

        /// <summary>
        /// Starts from the Eto main window, then looks up a public static
        /// MainWindowForDocument(RhinoDoc) by reflection. It uses that method's result when the
        /// method exists and returns a Window; otherwise the main window is kept.
        /// </summary>
        private static Window GetRhinoParentWindow(RhinoDoc doc)
        {
            Window parent = RhinoEtoApp.MainWindow;

            var mi = typeof(RhinoEtoApp).GetMethod("MainWindowForDocument",
                BindingFlags.Public | BindingFlags.Static,
                null,
                new Type[] { typeof(RhinoDoc) },
                null);

            if (mi != null)
            {
                var w = mi.Invoke(null, new object[] { doc }) as Window;
                if (w != null)
                    parent = w;
            }

            return parent;
        }

        /// <summary>
        /// Keeps a stored setting usable as a list default. For example, with count 3, index 5
        /// gives 2 and index -1 gives 0; count 0 or less gives 0.
        /// </summary>
        private static int ClampIndex(int index, int count)
        {
            if (count <= 0) return 0;
            if (index < 0) return 0;
            if (index >= count) return count - 1;
            return index;
        }

        /// <summary>
        /// Get options from command line (scriptable mode)
        /// </summary>
        public static Result GetOptionsFromCommandLine(RhinoDoc doc, ref SectionDialogData data)
        {
            // The position of the picked entry is stored as data.Projection, so the third entry
            // (index 2) is the value the annotation visibility test below compares against.
            LocalizeStringPair[] projectionDescriptions =
            {
            Localization.LocalizeCommandOptionValue("ParallelAndReflected", 3746),
            Localization.LocalizeCommandOptionValue("Parallel", 3747),
            Localization.LocalizeCommandOptionValue("Perspective", 3748),
            Localization.LocalizeCommandOptionValue("Reflected", 1316)
            };

            // The picked position becomes data.ObjectProperties, so entry order must match the
            // integer values stored for the plane.
            LocalizeStringPair[] objectPropertyDescriptions =
            {
            Localization.LocalizeCommandOptionValue("FromInputObjects", 3749),
            Localization.LocalizeCommandOptionValue("ByOutputLayers", 3750),
            Localization.LocalizeCommandOptionValue("UseSourceLayers", 3751)
            };


            // The picked position becomes data.LabelType.
            LocalizeStringPair[] labelStyleDescriptions =
            {
            Localization.LocalizeCommandOptionValue("Dot", 3752),
            Localization.LocalizeCommandOptionValue("Text", 3753)
            };

            // Each pass rebuilds the prompt from the current data, so options that depend on other
            // options appear or disappear after each click. The loop ends only on Cancel, on Enter
            // with a valid reference point, or on a failed reference point pick.
            while (true)
            {
                // Define commands
                var gx = new GetOption();
                gx.SetCommandPrompt(Localization.LocalizeString(
                    "Section options. Press Enter when done", 3672));
                // Accepting nothing lets Enter finish the loop, subject to the reference point
                // check below.
                gx.AcceptNothing(true);

                // Add options
                var inPlaceNoYes = new OptionToggle(data.InPlace,
                    Localization.LocalizeCommandOptionValue("No", 3754),
                    Localization.LocalizeCommandOptionValue("Yes", 3755));
                var autoNo = new OptionToggle(data.AutoUpdate,
                    Localization.LocalizeCommandOptionValue("No", 3756),
                    Localization.LocalizeCommandOptionValue("Yes", 3757));
                var showNoYes = new OptionToggle(data.CreateSectionHatch,
                    Localization.LocalizeCommandOptionValue("No", 3758),
                    Localization.LocalizeCommandOptionValue("Yes", 3759));
                var fillNoYes = new OptionToggle(data.CreateSectionSurface,
                    Localization.LocalizeCommandOptionValue("No", 3760),
                    Localization.LocalizeCommandOptionValue("Yes", 3761));
                var backgroundNo = new OptionToggle(data.AddBackground,
                    Localization.LocalizeCommandOptionValue("No", 3762),
                    Localization.LocalizeCommandOptionValue("Yes", 3763));
                var tangNoYes = new OptionToggle(data.BackgroundTangents,
                    Localization.LocalizeCommandOptionValue("No", 3764),
                    Localization.LocalizeCommandOptionValue("Yes", 3765));
                var hidNoYes = new OptionToggle(data.BackgroundHidden,
                    Localization.LocalizeCommandOptionValue("No", 3766),
                    Localization.LocalizeCommandOptionValue("Yes", 3767));
                var silNoYes = new OptionToggle(data.BackgroundSceneSilhouette,
                    Localization.LocalizeCommandOptionValue("No", 3768),
                    Localization.LocalizeCommandOptionValue("Yes", 3769));
                var showLabel = new OptionToggle(data.ShowLabel,
                    Localization.LocalizeCommandOptionValue("No", 3770),
                    Localization.LocalizeCommandOptionValue("Yes", 3771));

                gx.AddOptionToggle(Localization.LocalizeCommandOptionName(
                    "AutoUpdate", 3719), ref autoNo);
                gx.AddOptionToggle(Localization.LocalizeCommandOptionName(
                    "InPlace", 3720), ref inPlaceNoYes);
                gx.AddOptionToggle(Localization.LocalizeCommandOptionName(
                    "ShowLabel", 3721), ref showLabel);
                // -1 marks the label style list as not added on this pass.
                var labelStyleListIndex = -1;
                // Label style is offered only while labels are shown.
                if (data.ShowLabel)
                {
                    labelStyleListIndex = gx.AddOptionList(
                        Localization.LocalizeCommandOptionName("LabelStyle", 3722),
                        labelStyleDescriptions, ClampIndex(data.LabelType, labelStyleDescriptions.Length));
                }

                var objectPropertyIndex = gx.AddOptionList(
                    Localization.LocalizeCommandOptionName("ObjectProperties", 3723),
                    objectPropertyDescriptions, ClampIndex(data.ObjectProperties, objectPropertyDescriptions.Length));

                gx.AddOptionToggle(Localization.LocalizeCommandOptionName(
                    "ShowHatch", 3724), ref showNoYes);
                gx.AddOptionToggle(Localization.LocalizeCommandOptionName(
                    "ShowSurface", 3725), ref fillNoYes);
                gx.AddOptionToggle(Localization.LocalizeCommandOptionName(
                    "AddBackground", 3726), ref backgroundNo);

                // Background sub-options and the projection list are offered only while
                // AddBackground is on; otherwise projectionIndex stays -1.
                var projectionIndex = -1;
                if (data.AddBackground)
                {
                    gx.AddOptionToggle(Localization.LocalizeCommandOptionName(
                        "AddTangents", 3727), ref tangNoYes);
                    gx.AddOptionToggle(Localization.LocalizeCommandOptionName(
                        "AddHidden", 3728), ref hidNoYes);
                    gx.AddOptionToggle(Localization.LocalizeCommandOptionName(
                        "AddSilhouette", 3729), ref silNoYes);
                    projectionIndex = gx.AddOptionList(
                        Localization.LocalizeCommandOptionName("Projection", 3730),
                        projectionDescriptions, ClampIndex(data.Projection, projectionDescriptions.Length));
                }

                // Annotation suboptions
                var annotationsNo = new OptionToggle(data.AddAnnotations,
                    Localization.LocalizeCommandOptionValue("No", 1362),
                    Localization.LocalizeCommandOptionValue("Yes", 1363));
                // AnnotationTypes is a bit set: 1 dimensions, 2 text, 4 dots, 8 leaders. For
                // example, a value of 5 seeds Dimensions and Dots as Yes.
                var dimNoYes = new OptionToggle((data.AnnotationTypes & 1) != 0,
                    Localization.LocalizeCommandOptionValue("No", 1364),
                    Localization.LocalizeCommandOptionValue("Yes", 1367));
                var textNoYes = new OptionToggle((data.AnnotationTypes & 2) != 0,
                    Localization.LocalizeCommandOptionValue("No", 1368),
                    Localization.LocalizeCommandOptionValue("Yes", 1369));
                var dotNoYes = new OptionToggle((data.AnnotationTypes & 4) != 0,
                    Localization.LocalizeCommandOptionValue("No", 1370),
                    Localization.LocalizeCommandOptionValue("Yes", 1371));
                var leaderNoYes = new OptionToggle((data.AnnotationTypes & 8) != 0,
                    Localization.LocalizeCommandOptionValue("No", 1372),
                    Localization.LocalizeCommandOptionValue("Yes", 1373));

                var annotationsIndex = -1;
                var dimIndex = -1;
                // Annotation options are hidden only when a background is added with projection
                // value 2; in every other case the AddAnnotations toggle is offered.
                if (!data.AddBackground || data.Projection != 2)
                {
                    annotationsIndex = gx.AddOptionToggle(Localization.LocalizeCommandOptionName("AddAnnotations", 1351), ref annotationsNo);
                    if (data.AddAnnotations)
                    {
                        // dimIndex also records that all four type toggles were added, which
                        // decides below whether the bit set is rebuilt.
                        dimIndex = gx.AddOptionToggle(Localization.LocalizeCommandOptionName("Dimensions", 1352), ref dimNoYes);
                        gx.AddOptionToggle(Localization.LocalizeCommandOptionName("Text", 1353), ref textNoYes);
                        gx.AddOptionToggle(Localization.LocalizeCommandOptionName("Dots", 1354), ref dotNoYes);
                        gx.AddOptionToggle(Localization.LocalizeCommandOptionName("Leaders", 1355), ref leaderNoYes);
                    }
                }

                // Plain option with no value; clicking it starts a separate point pick.
                var referencePointIndex = gx.AddOption(
                    Localization.LocalizeCommandOptionName("ReferencePoint", 3731));

                var res = gx.Get();

                // Cancel abandons every edit, since the caller returns before writing anything.
                if (res == GetResult.Cancel)
                    return Result.Cancel;

                if (res == GetResult.Nothing)
                {
                    // Enter is refused while the reference point is not valid, so Point3d.Unset
                    // keeps the prompt open until a point is picked.
                    if (!data.ReferencePoint.IsValid)
                    {
                        RhinoApp.WriteLine(Localization.LocalizeString("ReferencePoint is required.", 3673));
                        continue;
                    }
                    return Result.Success;
                }

                if (res == GetResult.Option)
                {
                    // After any option click, all shown toggles are copied into data, because a
                    // toggle clicked on this pass holds its new value.
                    data.InPlace = inPlaceNoYes.CurrentValue;
                    data.AutoUpdate = autoNo.CurrentValue;
                    data.CreateSectionHatch = showNoYes.CurrentValue;
                    data.CreateSectionSurface = fillNoYes.CurrentValue;
                    data.AddBackground = backgroundNo.CurrentValue;
                    // Background sub-toggles are copied only while AddBackground is on; otherwise
                    // the stored values are kept.
                    if (data.AddBackground)
                    {
                        data.BackgroundTangents = tangNoYes.CurrentValue;
                        data.BackgroundHidden = hidNoYes.CurrentValue;
                        data.BackgroundSceneSilhouette = silNoYes.CurrentValue;
                    }
                    data.ShowLabel = showLabel.CurrentValue;

                    // Annotation values are taken only when their toggles were offered on this
                    // pass, so hidden settings keep their stored values.
                    if (annotationsIndex >= 0)
                    {
                        data.AddAnnotations = annotationsNo.CurrentValue;

                        if (dimIndex >= 0)
                        {
                            // Rebuilds the bit set from the four toggles. For example, Dimensions
                            // and Leaders set to Yes gives 1 | 8 = 9.
                            data.AnnotationTypes =
                                (dimNoYes.CurrentValue ? 1 : 0) |
                                (textNoYes.CurrentValue ? 2 : 0) |
                                (dotNoYes.CurrentValue ? 4 : 0) |
                                (leaderNoYes.CurrentValue ? 8 : 0);
                        }
                    }

                    // The picked option's index tells which list or plain option was clicked;
                    // toggles were already handled above.
                    var getOption = gx.Option();

                    if (getOption.Index == projectionIndex)
                    {
                        data.Projection = getOption.CurrentListOptionIndex;
                    }
                    else if (getOption.Index == objectPropertyIndex)
                    {
                        data.ObjectProperties = getOption.CurrentListOptionIndex;
                    }
                    else if (labelStyleListIndex > 0 && getOption.Index == labelStyleListIndex)
                    {
                        data.LabelType = getOption.CurrentListOptionIndex;
                    }
                    else if (getOption.Index == referencePointIndex)
                    {
                        Point3d pt;
                        // The point pick accepts Enter, but Enter returns a non-success result and
                        // so cancels the whole command, like Escape.
                        if (RhinoGet.GetPoint(
                            Localization.LocalizeString("Reference point", 3674),
                            true, out pt) != Result.Success)
                        {
                            return Result.Cancel;
                        }
                        // A valid pick is stored, and the loop prompts again so more options can
                        // be changed before finishing.
                        if (pt.IsValid)
                        {
                            data.ReferencePoint = pt;
                        }
                    }
                }
            }
        }
    }
}
