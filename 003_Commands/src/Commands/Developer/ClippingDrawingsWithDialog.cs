/*
 * Runs a clipping-drawing command. After the required plug-in is loaded, the user selects clipping
 * planes. Any selected plane whose name is already used by another clipping plane, or by an
 * earlier selection, gets renamed. Option values are read from persistent settings into a
 * SectionDialogData and edited either in a semi-modal dialog (interactive runs) or in a looping
 * command-line prompt (scripted runs). For each plane, a section is added through
 * SectionToolsCall, its corner box is flattened to world XY, a placement point is picked or
 * reused, and every option is pushed to the section before its layout is updated and an instance
 * of the resulting block is added. Settings are written back only when every plane has been
 * processed, so an early return leaves stored options untouched.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.PlugIns;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Text.Json;
using System.Threading.Tasks;

namespace Commands.Commands.Developer {
    public class ClippingDrawingsWithDialog : Rhino.Commands.Command
    {
        public override string EnglishName => LOC.COMMANDNAME("ClippingDrawings");

        /// <summary>
        /// Returns Failure in these cases: the plug-in cannot load, a unique name cannot be
        /// produced, the first selection is not a clipping plane surface, the dialog is not
        /// accepted, or Use Source Layers meets worksession content. A cancelled selection or
        /// placement pick returns that prompt's own result.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // The plug-in is loaded by id before anything is asked of the user, so no selection is
            // requested when it is unavailable.
            var loaded = PlugIn.LoadPlugIn(new Guid("FBDB1D7F-8CFB-42C1-9858-87CB6315932C"));
            if (!loaded)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("SectionTools plugin is not loaded. Please load it first.", 3675));
                return Result.Failure;
            }

            //Ask the user to select some objects
            var result = RhinoGet.GetMultipleObjects(
                Localization.LocalizeString("Select clipping planes", 3676),
                false,
                ObjectType.ClippingPlane,
                out ObjRef[] clpRefs);
            if (result != Result.Success)
                return result;

            //Filter for clipping planes
            var filteredRefs = clpRefs.
                Where(rhObj => rhObj != null && rhObj.Object() != null && rhObj.Object().Attributes != null && rhObj.Object().ObjectType == ObjectType.ClippingPlane).
                ToArray();

            //Check and rename loaded clipping planes against existing clipping planes
            // A clipping plane should be automatically renamed when it is loaded into the document by inserting a file proxy object
            // and adding the file as a reference. However if the user alters the file of the file reference object, the clipping plane
            // names are not updated. This is addressed here. Passing a list of clipping plane names that eventually gets updated
            List<string> names = new List<string>();
            // Hidden, locked and reference planes are all enumerated, so names brought in through
            // inserted reference files count as taken.
            var enumeratorSettings = new ObjectEnumeratorSettings
            {
                ObjectTypeFilter = ObjectType.ClippingPlane,
                DeletedObjects = false,
                ReferenceObjects = true,
                HiddenObjects = true,
                LockedObjects = true
            };

            foreach (RhinoObject clippingPlane in doc.Objects.GetObjectList(enumeratorSettings))
            {
                if (clippingPlane is null)
                    continue;
                // Selected planes are the ones being checked; leaving them out stops a plane's own
                // name from counting as a clash with itself.
                if (clippingPlane.IsSelected(false) > 0) //exclude selected objects
                    continue;

                var attributes = clippingPlane.Attributes;
                var name = attributes?.Name;
                if (!string.IsNullOrWhiteSpace(name))
                {
                    names.Add(name!.Trim());
                }
            }

            var rename = false;
            foreach (var rhObj in filteredRefs)
            {
                var oldName = rhObj.Object().Name;
                // Each resulting name is appended to the list below. As a result, two selected
                // planes both named A_01 become A_01 and A_00, because the second is stripped to A
                // and gets the lowest free suffix.
                var newName = GetUnusedCPName(doc, oldName, names);
                if (newName is null)
                {
                    RhinoApp.WriteLine(Localization.LocalizeString("Failed to generate a unique name for the clipping plane with id {0}.", 3677), rhObj.ObjectId);
                    return Result.Failure;
                }
                // Attributes are only rewritten when the name changes. The new name still enters
                // the list even if the modification fails, so later planes avoid it.
                if (oldName != newName)
                {
                    var attributes = rhObj.Object().Attributes.Duplicate();
                    attributes.Name = newName;

                    if (doc.Objects.ModifyAttributes(rhObj.Object(), attributes, quiet: true))
                    {
                        rename = true;
                    }
                }
                names.Add(newName);
            }
            // A single redraw after all renames, and only if at least one rename succeeded.
            if (rename)
            {
                doc.Views.Redraw();
            }

            // options
            var optionsPropertyType = Settings.GetInteger("PropertyType", 0);
            var createSectionHatch = Settings.GetBool("Hatch", true);
            var createSectionSurface = Settings.GetBool("Surface", true);

            var addBackground = Settings.GetBool("Background", true);
            var projType = Settings.GetInteger("ProjType", 1);
            var optionsHide = Settings.GetBool("Hidden", true);
            var optionsTan = Settings.GetBool("Tangent", true);
            var optionsSil = Settings.GetBool("Silhouette", false);

            var labelType = Settings.GetInteger("LabelType", 1);

            var projInPlace = Settings.GetBool("ProjInPlace", false);
            var autoUpdate = Settings.GetBool("AutoUpdate", true);
            var showLabel = Settings.GetBool("ShowLabel", true);
            var outputAttributeToCommon = Settings.GetBool("OutputToCommon", false);

            var annotations = Settings.GetBool("AddAnnotations", false);
            var annotationTypes = Settings.GetInteger("AnnotationTypes", 15);


            // ReferencePoint is not persisted and always starts unset, so each run falls back to
            // box centers unless a point is picked on the command line.
            var data = new SectionDialogData
            {
                InPlace = projInPlace,
                AutoUpdate = autoUpdate,
                Projection = projType,
                ObjectProperties = optionsPropertyType,
                ReferencePoint = Point3d.Unset,
                CreateSectionHatch = createSectionHatch,
                CreateSectionSurface = createSectionSurface,

                AddBackground = addBackground,
                BackgroundTangents = optionsTan,
                BackgroundHidden = optionsHide,
                BackgroundSceneSilhouette = optionsSil,
                ShowLabel = showLabel,
                LabelType = labelType,
                OutputToCommon = outputAttributeToCommon,
                AddAnnotations = annotations,
                AnnotationTypes = annotationTypes
            };

            // Only the first selected plane supplies the plane given to the dialog and used to
            // anchor every placement preview.
            var clpObjRef = new ObjRef(filteredRefs[0]);
            var clpPlaneSurface = clpObjRef.Geometry() as ClippingPlaneSurface;
            if (clpPlaneSurface is null)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("Selected object is not a clipping plane surface.", 3678));
                return Result.Failure;
            }
            var clipPlane = clpPlaneSurface.Plane;
            var isWorkingPlane = true;

            if (mode == RunMode.Interactive)
            {
                var dialog = new SectionDialog(doc, data, clipPlane, isWorkingPlane);
                var parentWindow = GetRhinoParentWindow(doc);
                dialog.ShowSemiModal(doc, parentWindow);
                // Any dialog result other than Success ends the command as Failure before any
                // section is made.
                if (dialog.Result != Result.Success)
                    return Result.Failure;
            }
            else
            {
                var rc = GetOptionsFromCommandLine(doc, ref data);
                if (rc != Result.Success)
                    return rc;
            }
            //check if Worksession layer is involved
            if (data.ObjectProperties == 2)
                foreach (var rhObj in filteredRefs)
                {
                    if (SectionToolsCall.CPAffectsWorksessionContent(rhObj))
                    {
                        Dialogs.ShowMessage(
                            Localization.LocalizeString(
                                "Clipping Drawings Properties cannot use 'Use Source Layers' when clipping worksession geometry. Worksession layers are reference-only. Nothing done.\n\nRe-run the command with a different Properties option, or exclude worksession layers and objects.",
                                3715),
                            Localization.LocalizeString("Worksession Layers are Read Only", 3892),
                            ShowMessageButton.OK,
                            ShowMessageIcon.Warning);
                        return Result.Failure;
                    }
                }

            var createdCount = 0;
            // Remembers the first picked placement so later planes can reuse it when a reference
            // point was set.
            var sharedReferencePoint = Point3d.Unset;

            foreach (var rhObj in filteredRefs)
            {
                // A negative index means no section was added; that plane is skipped and not
                // counted.
                var idx = SectionToolsCall.AddSection(rhObj);
                if (idx >= 0)
                {
                    SectionToolsCall.GetPlacementPoint(rhObj);
                    var corners = SectionToolsCall.GetSectionCorners(rhObj);
                    // A section with no corners is skipped after being added and does not raise
                    // createdCount.
                    if (corners is null || corners.Length == 0) continue;

                    var boundingBox = new BoundingBox(corners);
                    var targetPoint = data.ReferencePoint;
                    if (targetPoint == Point3d.Unset) targetPoint = boundingBox.Center;

                    // The target point sent to the section is always the unflattened box center,
                    // regardless of any reference point.
                    var autoPoint = boundingBox.Center;

                    // The picked or default target is projected onto this plane's own clip plane
                    // before anything else uses it.
                    var sectionPlane = rhObj.Geometry() is ClippingPlaneSurface cp ? cp.Plane : Plane.Unset;
                    targetPoint = sectionPlane.ClosestPoint(targetPoint);
                    // Negating both Z and Y keeps X and keeps the frame right-handed, since X
                    // cross (-Y) equals -Z.
                    sectionPlane.ZAxis = -sectionPlane.ZAxis;
                    sectionPlane.YAxis = -sectionPlane.YAxis;
                    sectionPlane.Origin = targetPoint;
                    // The plane equation is refreshed after the axes and origin change.
                    sectionPlane.UpdateEquation();

                    var worldPlane = Plane.WorldXY;
                    // The section plane's origin is already targetPoint, so this origin equals
                    // targetPoint. The mapping below therefore turns the section plane onto world
                    // XY while keeping targetPoint fixed.
                    worldPlane.Origin = sectionPlane.ClosestPoint(targetPoint);
                    var xform0 = Transform.PlaneToPlane(sectionPlane, worldPlane);
                    //bbox arrives on the section's clip plane after AddSection; flatten to WorldXY before placing or prompting
                    boundingBox.Transform(xform0);
                    // Projecting onto that XY plane removes any leftover depth, leaving a flat box
                    // at targetPoint's height.
                    var xform1 = Transform.PlanarProjection(worldPlane);
                    boundingBox.Transform(xform1);

                    var placeCenter = boundingBox.Center;
                    // In-place placement keeps the flattened box center. Otherwise the first
                    // created section always prompts. Later sections prompt again only when no
                    // reference point was set; if one was set, they reuse the first picked point.
                    if (!data.InPlace)
                    {
                        if (createdCount == 0 || data.ReferencePoint == Point3d.Unset)
                        {
                            // The preview uses the flattened box corners and anchors them on
                            // targetPoint projected onto the first plane's clip plane; the getter
                            // is disposed after the pick.
                            using var gp = new SectionRectangleGetPoint(clipPlane, boundingBox.GetCorners(), targetPoint);
                            gp.SetCommandPrompt(Localization.LocalizeString("Placement point", 3679));
                            gp.Get();
                            // A cancelled pick returns at once. Sections already added in this run
                            // remain, and settings are not saved.
                            if (gp.CommandResult() != Result.Success)
                                return gp.CommandResult();
                            var gpPt = gp.Point();
                            // An invalid pick leaves the box center in place and does not set the
                            // shared point.
                            if (gpPt.IsValid)
                            {
                                placeCenter = gpPt;
                                sharedReferencePoint = gpPt;
                            }
                        }
                        else if (sharedReferencePoint != Point3d.Unset)
                        {
                            placeCenter = sharedReferencePoint;
                        }
                    }
                    // Every option is set before UpdateLayout. The target receives the raw box
                    // center, while the reference receives the plane-projected targetPoint.
                    SectionToolsCall.SetPropertyType(rhObj, data.ObjectProperties);
                    SectionToolsCall.SetHatch(rhObj, data.CreateSectionHatch);
                    SectionToolsCall.SetSurface(rhObj, data.CreateSectionSurface);
                    SectionToolsCall.SetBackground(rhObj, data.AddBackground);
                    SectionToolsCall.SetProjectionType(rhObj, data.Projection);
                    SectionToolsCall.SetTargetPoint(rhObj, autoPoint);
                    SectionToolsCall.SetHidden(rhObj, data.BackgroundHidden);
                    SectionToolsCall.SetTangent(rhObj, data.BackgroundTangents);
                    SectionToolsCall.SetSilhouette(rhObj, data.BackgroundSceneSilhouette);
                    SectionToolsCall.SetLabelType(rhObj, data.LabelType);
                    SectionToolsCall.SetReferencePoint(rhObj, targetPoint);
                    SectionToolsCall.SetProjectInPlace(rhObj, data.InPlace);
                    SectionToolsCall.SetAutoUpdate(rhObj, data.AutoUpdate);
                    SectionToolsCall.SetShowLabel(rhObj, data.ShowLabel);
                    SectionToolsCall.SetCommonLayout(rhObj, data.OutputToCommon);
                    SectionToolsCall.SetAnnotations(rhObj, data.AddAnnotations);
                    SectionToolsCall.SetAnnotationTypes(rhObj, data.AnnotationTypes);
                    SectionToolsCall.SetPlacementPoint(rhObj, placeCenter);
                    SectionToolsCall.UpdateLayout(rhObj, update: true);
                    // An empty id means no block definition is reported, so no instance is added.
                    var blockId = SectionToolsCall.GetBlockId(rhObj);
                    if (blockId != Guid.Empty)
                    {
                        // retrieve the instance definition from the document
                        var def = doc.InstanceDefinitions.FindId(blockId);
                        if (def is not null)
                        {
                            //add new block instance to document
                            var newObjid = doc.Objects.AddInstanceObject(def.Index, Transform.Identity);
                            if (newObjid == Guid.Empty)
                            {
                                RhinoApp.WriteLine(Localization.LocalizeString("Failed to insert block instance.", 3680));
                            }
                            else
                            {
                                // save output block information
                                SectionToolsCall.SetPlacementId(rhObj, newObjid);
                            }
                            doc.Views.Redraw();
                        }
                    }

                    // Counts every section that got this far, even if inserting its block failed.
                    createdCount++;
                }
            }

            // Reached only after all planes are processed; stores the final options for the next
            // run.
            Settings.SetInteger("PropertyType", data.ObjectProperties);
            Settings.SetBool("Hatch", data.CreateSectionHatch);
            Settings.SetBool("Surface", data.CreateSectionSurface);

            Settings.SetBool("Background", data.AddBackground);
            Settings.SetInteger("ProjType", data.Projection);
            Settings.SetBool("Hidden", data.BackgroundHidden);
            Settings.SetBool("Tangent", data.BackgroundTangents);
            Settings.SetBool("Silhouette", data.BackgroundSceneSilhouette);
            Settings.SetInteger("LabelType", data.LabelType);
            Settings.SetBool("ProjInPlace", data.InPlace);
            Settings.SetBool("AutoUpdate", data.AutoUpdate);
            Settings.SetBool("ShowLabel", data.ShowLabel);
            Settings.SetBool("OutputToCommon", data.OutputToCommon);
            Settings.SetBool("AddAnnotations", data.AddAnnotations);
            Settings.SetInteger("AnnotationTypes", data.AnnotationTypes);

            return Result.Success;
        }

        /// <summary>
        /// Returns baseName unchanged when it is non-blank and not yet used. Otherwise it removes a
        /// trailing _N suffix (N from 0 to 999) or a dangling underscore, then returns the first
        /// base_NN not yet used. Blank names become CP_00, CP_01 and so on, and an empty string is
        /// returned when all 1000 numbers are taken.
        /// </summary>
        private static string? GetUnusedCPName(RhinoDoc doc, string baseName, IEnumerable<string> names)
        {
            if (doc is null)
                throw new ArgumentNullException(nameof(doc));
            // Materialised once so the repeated Contains checks below do not re-enumerate the
            // sequence.
            var namesArray = names as string[] ?? names.ToArray();
            if (namesArray.Length == 0)
            {
                // If there are no names at all, then we can use the baseName without checking for uniqueness.
                if (!string.IsNullOrWhiteSpace(baseName))
                    return baseName;
            }
            else
            {
                // If the baseName is not empty and does not appear in the list of names, then we can use it without renaming.
                if (!string.IsNullOrWhiteSpace(baseName) && !namesArray.Contains(baseName))
                    return baseName;
            }

            if (string.IsNullOrWhiteSpace(baseName))
            {
                baseName = "CP";
            }

            // If there is a known clipping plane naming convention i.e. XXX_00, strip out the end
            var index = baseName.LastIndexOf('_');
            // Requiring index > 0 keeps a leading underscore, so "_5" is not stripped and becomes
            // "_5_00".
            if (index > 0)
            {
                // insurance... make sure that we actually have something to convert to an int
                if (index < baseName.Length - 1)
                {
                    if (int.TryParse(baseName.Substring(index + 1), out var num))
                    {
                        // Only suffixes 0 to 999 count as numbering: "Wall_007" parses as 7 and
                        // reduces to "Wall", while "Wall_2024" stays whole and becomes
                        // "Wall_2024_00".
                        if (0 <= num && num < 1000)
                            baseName = baseName.Substring(0, index);
                    }
                }
                // or there is just a dangling underscore at the end
                else if (index == baseName.Length - 1)
                {
                    baseName = baseName.Substring(0, index);
                }
            }

            // Generate a unique name from the base name and a two-digit number
            for (var n = 0; n < 1000; n++)
            {
                // The 00 format pads to at least two digits, so n = 5 gives "Wall_05" and n = 123
                // gives "Wall_123".
                var name = string.Format("{0}_{1:00}", baseName, n);

                // Check for conflicts with the name we are about to assign
                if (!namesArray.Contains(name))
                {
                    return name;
                }
            }
            return string.Empty;
        }
        /// <summary>
        /// Starts from the main Eto window. When RhinoEtoApp has a public static
        /// MainWindowForDocument(RhinoDoc), it uses the window returned for this document instead;
        /// reflection lets the code run whether or not that method exists.
        /// </summary>
        static Window GetRhinoParentWindow(RhinoDoc doc)
        {
            var result = RhinoEtoApp.MainWindow;
            var method = typeof(RhinoEtoApp).GetMethod(
                "MainWindowForDocument",
                BindingFlags.Public | BindingFlags.Static,
                binder: null,
                types: new[] { typeof(RhinoDoc) },
                modifiers: null);
            if (method != null) // In V6 and beyond, use MainWindowForDocument, it handles MDI properly.
            {
                // A null or non-Window result keeps the main window.
                if (method.Invoke(null, new object[] { doc }) is Window mainWindowForDoc)
                    result = mainWindowForDoc;
            }
            return result;
        }
        /// <summary>
        /// Forces a stored index into 0..count-1 so AddOptionList receives a valid default. For
        /// example, 5 with 4 choices becomes 3, and -1 becomes 0.
        /// </summary>
        static int ClampIndex(int index, int count)
        {
            if (count <= 0) return 0;
            if (index < 0) return 0;
            if (index >= count) return count - 1;
            return index;
        }
        /// <summary>
        /// Rebuilds the prompt on every pass so the options shown track the current values. Label
        /// style appears only while labels show, OutputToCommon only when ObjectProperties is below
        /// 2, background details and projection only with a background, and annotations unless a
        /// background uses Perspective (2). Enter returns Success with data as edited, and Cancel
        /// returns Failure.
        /// </summary>
        public static Result GetOptionsFromCommandLine(RhinoDoc doc, ref SectionDialogData data)
        {
            // Order matches the Projection indexes in SectionDialogData: 0 ParallelAndReflected, 1
            // Parallel, 2 Perspective, 3 Reflected.
            var projOptions = new[]
            {
                Localization.LocalizeCommandOptionValue("ParallelAndReflected", 3772),
                Localization.LocalizeCommandOptionValue("Parallel", 3773),
                Localization.LocalizeCommandOptionValue("Perspective", 3774),
                Localization.LocalizeCommandOptionValue("Reflected", 1317),
            };
            var objPropertyOptions = new[]
            {
                Localization.LocalizeCommandOptionValue("FromInputObjects", 3775),
                Localization.LocalizeCommandOptionValue("ByOutputLayers", 3776),
                Localization.LocalizeCommandOptionValue("UseSourceLayers", 3777),
            };
            var labelStyleOptions = new[]
            {
                Localization.LocalizeCommandOptionValue("Dot", 3778),
                Localization.LocalizeCommandOptionValue("Text", 3779),
            };

            while (true)
            {
                // A fresh GetOption each pass, because the set of options depends on values
                // changed in the previous pass.
                var go = new GetOption();
                go.SetCommandPrompt(Localization.LocalizeString("Section options. Press Enter when done", 3681));
                go.AcceptNothing(true);

                // Toggles are rebuilt from data each pass, so a toggle that is not shown still
                // holds the data value.
                var inPlaceOpt = new OptionToggle(data.InPlace, Localization.LocalizeCommandOptionValue("No", 3780), Localization.LocalizeCommandOptionValue("Yes", 3781));
                var autoUpdateOpt = new OptionToggle(data.AutoUpdate, Localization.LocalizeCommandOptionValue("No", 3782), Localization.LocalizeCommandOptionValue("Yes", 3783));
                var hatchOpt = new OptionToggle(data.CreateSectionHatch, Localization.LocalizeCommandOptionValue("No", 3784), Localization.LocalizeCommandOptionValue("Yes", 3785));
                var surfaceOpt = new OptionToggle(data.CreateSectionSurface, Localization.LocalizeCommandOptionValue("No", 3786), Localization.LocalizeCommandOptionValue("Yes", 3787));

                var backgroundOpt = new OptionToggle(data.AddBackground, Localization.LocalizeCommandOptionValue("No", 3788), Localization.LocalizeCommandOptionValue("Yes", 3789));
                var backgroundTangentOpt = new OptionToggle(data.BackgroundTangents, Localization.LocalizeCommandOptionValue("No", 3790), Localization.LocalizeCommandOptionValue("Yes", 3791));
                var backgroundHiddenOpt = new OptionToggle(data.BackgroundHidden, Localization.LocalizeCommandOptionValue("No", 3792), Localization.LocalizeCommandOptionValue("Yes", 3793));
                var backgroundSilhouetteOpt = new OptionToggle(data.BackgroundSceneSilhouette, Localization.LocalizeCommandOptionValue("No", 3794), Localization.LocalizeCommandOptionValue("Yes", 3795));

                var showLabelOpt = new OptionToggle(data.ShowLabel, Localization.LocalizeCommandOptionValue("No", 3796), Localization.LocalizeCommandOptionValue("Yes", 3797));
                var outputToCommonOpt = new OptionToggle(data.OutputToCommon, Localization.LocalizeCommandOptionValue("No", 3798), Localization.LocalizeCommandOptionValue("Yes", 3799));

                go.AddOptionToggle(Localization.LocalizeCommandOptionName("AutoUpdate", 3732), ref autoUpdateOpt);
                go.AddOptionToggle(Localization.LocalizeCommandOptionName("InPlace", 3733), ref inPlaceOpt);
                go.AddOptionToggle(Localization.LocalizeCommandOptionName("ShowLabel", 3734), ref showLabelOpt);

                int labelStyleListIndex = -1;

                if (data.ShowLabel)
                {
                    labelStyleListIndex = go.AddOptionList(
                        Localization.LocalizeCommandOptionName("LabelStyle", 3735),
                        labelStyleOptions,
                        ClampIndex(data.LabelType, labelStyleOptions.Length));
                }

                int objPropertyListIndex = go.AddOptionList(
                    Localization.LocalizeCommandOptionName("ObjectProperties", 3736),
                    objPropertyOptions,
                    ClampIndex(data.ObjectProperties, objPropertyOptions.Length));

                // OutputToCommon is not offered for UseSourceLayers (2).
                if (data.ObjectProperties < 2)
                    go.AddOptionToggle(Localization.LocalizeCommandOptionName("OutputToCommon", 3737), ref outputToCommonOpt);

                go.AddOptionToggle(Localization.LocalizeCommandOptionName("ShowHatch", 3738), ref hatchOpt);
                go.AddOptionToggle(Localization.LocalizeCommandOptionName("ShowSurface", 3739), ref surfaceOpt);

                go.AddOptionToggle(Localization.LocalizeCommandOptionName("AddBackground", 3740), ref backgroundOpt);
                int projListIndex = -1;
                if (data.AddBackground)
                {
                    go.AddOptionToggle(Localization.LocalizeCommandOptionName("AddTangents", 3741), ref backgroundTangentOpt);
                    go.AddOptionToggle(Localization.LocalizeCommandOptionName("AddHidden", 3742), ref backgroundHiddenOpt);
                    go.AddOptionToggle(Localization.LocalizeCommandOptionName("AddSilhouette", 3743), ref backgroundSilhouetteOpt);

                    projListIndex = go.AddOptionList(
                        Localization.LocalizeCommandOptionName("Projection", 3744),
                        projOptions,
                        ClampIndex(data.Projection, projOptions.Length));
                }

                var addAnnotationsOpt = new OptionToggle(data.AddAnnotations, Localization.LocalizeCommandOptionValue("No", 1374), Localization.LocalizeCommandOptionValue("Yes", 1375));
                var dimsOpt = new OptionToggle((data.AnnotationTypes & 1) != 0, Localization.LocalizeCommandOptionValue("No", 1380), Localization.LocalizeCommandOptionValue("Yes", 1381));
                var textOpt = new OptionToggle((data.AnnotationTypes & 2) != 0, Localization.LocalizeCommandOptionValue("No", 1382), Localization.LocalizeCommandOptionValue("Yes", 1383));
                var dotsOpt = new OptionToggle((data.AnnotationTypes & 4) != 0, Localization.LocalizeCommandOptionValue("No", 1384), Localization.LocalizeCommandOptionValue("Yes", 1406));
                var leadersOpt = new OptionToggle((data.AnnotationTypes & 8) != 0, Localization.LocalizeCommandOptionValue("No", 1407), Localization.LocalizeCommandOptionValue("Yes", 1408));
                int addAnnotationsToggleIndex = -1;
                int dimsToggleIndex = -1;
                // Annotation options are hidden only when a background uses Perspective projection
                // (2).
                if (!data.AddBackground || data.Projection != 2)
                {
                    addAnnotationsToggleIndex = go.AddOptionToggle(Localization.LocalizeCommandOptionName("AddAnnotations", 1357), ref addAnnotationsOpt);
                    if (data.AddAnnotations)
                    {
                        dimsToggleIndex = go.AddOptionToggle(Localization.LocalizeCommandOptionName("Dimensions", 1358), ref dimsOpt);
                        go.AddOptionToggle(Localization.LocalizeCommandOptionName("Text", 1359), ref textOpt);
                        go.AddOptionToggle(Localization.LocalizeCommandOptionName("Dots", 1360), ref dotsOpt);
                        go.AddOptionToggle(Localization.LocalizeCommandOptionName("Leaders", 1361), ref leadersOpt);
                    }
                }

                int refPointOptIndex = go.AddOption(Localization.LocalizeCommandOptionName("ReferencePoint", 3745));

                var res = go.Get();
                if (res == GetResult.Cancel)
                    return Result.Failure;
                if (res == GetResult.Nothing)
                    return Result.Success;
                // Any other result, such as a typed point or string, just shows the prompt again.
                if (res != GetResult.Option)
                    continue;

                // Preserve toggle values that the user explicitly toggled.
                data.InPlace = inPlaceOpt.CurrentValue;
                data.AutoUpdate = autoUpdateOpt.CurrentValue;
                data.CreateSectionHatch = hatchOpt.CurrentValue;
                data.CreateSectionSurface = surfaceOpt.CurrentValue;

                // Background details are copied only when they were shown; otherwise the stored
                // values remain for a later pass.
                data.AddBackground = backgroundOpt.CurrentValue;
                if (data.AddBackground)
                {
                    data.BackgroundTangents = backgroundTangentOpt.CurrentValue;
                    data.BackgroundHidden = backgroundHiddenOpt.CurrentValue;
                    data.BackgroundSceneSilhouette = backgroundSilhouetteOpt.CurrentValue;
                }

                data.ShowLabel = showLabelOpt.CurrentValue;
                // Copied even when the toggle was hidden; in that case it equals the existing data
                // value, so nothing changes.
                data.OutputToCommon = outputToCommonOpt.CurrentValue;

                if (addAnnotationsToggleIndex >= 0)
                {
                    data.AddAnnotations = addAnnotationsOpt.CurrentValue;
                    if (dimsToggleIndex >= 0)
                    {
                        // Builds the flags from the four toggles. For example, Dimensions and Dots
                        // on gives 1 | 4 = 5, and all four gives 15.
                        data.AnnotationTypes =
                            (dimsOpt.CurrentValue ? 1 : 0) |
                            (textOpt.CurrentValue ? 2 : 0) |
                            (dotsOpt.CurrentValue ? 4 : 0) |
                            (leadersOpt.CurrentValue ? 8 : 0);
                    }
                }

                // GetOption.Option() returns the selected/toggled option by index.
                var option = go.Option();

                // React immediately to setting changes so the prompt updates.
                if (option.Index == projListIndex)
                {
                    // List choices update data and loop at once so dependent options appear or
                    // vanish. projListIndex stays -1 while the projection list is hidden.
                    data.Projection = option.CurrentListOptionIndex;
                    continue;
                }
                if (option.Index == objPropertyListIndex)
                {
                    data.ObjectProperties = option.CurrentListOptionIndex;
                    continue;
                }
                if (labelStyleListIndex > 0 && option.Index == labelStyleListIndex)
                {
                    data.LabelType = option.CurrentListOptionIndex;
                    continue;
                }

                // Toggle picks match none of these branches and fall to the loop's end,
                // re-prompting with values already copied above.
                if (option.Index == refPointOptIndex)
                {
                    // Enter is accepted here, and a cancelled pick aborts the options with
                    // Failure. Only a valid point replaces ReferencePoint, which then makes later
                    // sections reuse the first placement.
                    var grp = RhinoGet.GetPoint(Localization.LocalizeString("Reference point", 3683), true, out Point3d pt);
                    if (grp != Result.Success)
                        return Result.Failure;

                    if (pt.IsValid)
                        data.ReferencePoint = pt;
                    continue;
                }
            }
        }
    }
}
