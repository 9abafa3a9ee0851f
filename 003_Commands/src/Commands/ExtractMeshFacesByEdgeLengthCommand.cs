/*
 * Implements a Rhino command that picks one mesh and lets a view model choose faces by edge
 * length. The view model runs as a dialog, or on the command line in scripted runs. The command
 * then acts on the chosen faces according to the mode: it extracts them to a new mesh, copies
 * them, collapses them, adds border lines, or selects them. After a successful run, RunCommand
 * stores the comparison direction, edge length and mode for the next run. The two subclasses only
 * preset Mode before delegating, so each starts the same flow in a different mode.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.Input;

namespace Commands.Commands
{
    /// <summary>
    /// The base command; its RunCommand is shared by the collapse and select subclasses below,
    /// which differ only in the Mode they set first.
    /// </summary>
    public class ExtractMeshFacesByEdgeLengthCommand : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("ExtractMeshFacesByEdgeLength");
        /// <summary>
        /// Carries the mode across runs: it seeds the view model at the start of RunCommand and is
        /// overwritten with the view model's mode after a successful run, so the next run of the
        /// same command instance starts where the last one ended.
        /// </summary>
        protected CommandMode Mode;

        /// <summary>
        /// Writes one localized line to the command history. Counts 0 to 9 each have their own
        /// string, and larger counts go through a format string; for example, 12 in Collapse mode
        /// is inserted into the plural collapse text. Any mode other than Extract, Collapse or
        /// CopyFaces, including Border, falls through to the selection wording.
        /// </summary>
        public static void ReportDetailsToUser(int count, CommandMode mode)
        {
            switch (count)
            {
                case 0:
                    RhinoApp.WriteLine(CommandMode.Extract == mode
                                           ? Localization.LocalizeString("Extracted 0 faces.", 249)
                                           : CommandMode.Collapse == mode
                                               ? Localization.LocalizeString("Collapsed 0 faces.", 311)
                                               : CommandMode.CopyFaces == mode
                                                   ? Localization.LocalizeString("Copied 0 faces.", 573)
                                                   : Localization.LocalizeString("Selected 0 faces.", 623));
                    break;
                // Count 1 is the only case that uses the singular word face.
                case 1:
                    RhinoApp.WriteLine(CommandMode.Extract == mode
                                           ? Localization.LocalizeString("Extracted 1 face.", 250)
                                           : CommandMode.Collapse == mode
                                               ? Localization.LocalizeString("Collapsed 1 face.", 312)
                                               : CommandMode.CopyFaces == mode
                                                   ? Localization.LocalizeString("Copied 1 face.", 574)
                                                   : Localization.LocalizeString("Selected 1 face.", 624));
                    break;
                case 2:
                    RhinoApp.WriteLine(CommandMode.Extract == mode
                                           ? Localization.LocalizeString("Extracted 2 faces.", 251)
                                           : CommandMode.Collapse == mode
                                               ? Localization.LocalizeString("Collapsed 2 faces.", 313)
                                               : CommandMode.CopyFaces == mode
                                                   ? Localization.LocalizeString("Copied 2 faces.", 575)
                                                   : Localization.LocalizeString("Selected 2 faces.", 625));
                    break;
                case 3:
                    RhinoApp.WriteLine(CommandMode.Extract == mode
                                           ? Localization.LocalizeString("Extracted 3 faces.", 252)
                                           : CommandMode.Collapse == mode
                                               ? Localization.LocalizeString("Collapsed 3 faces.", 314)
                                               : CommandMode.CopyFaces == mode
                                                   ? Localization.LocalizeString("Copied 3 faces.", 576)
                                                   : Localization.LocalizeString("Selected 3 faces.", 626));
                    break;
                case 4:
                    RhinoApp.WriteLine(CommandMode.Extract == mode
                                           ? Localization.LocalizeString("Extracted 4 faces.", 275)
                                           : CommandMode.Collapse == mode
                                               ? Localization.LocalizeString("Collapsed 4 faces.", 315)
                                               : CommandMode.CopyFaces == mode
                                                   ? Localization.LocalizeString("Copied 4 faces.", 577)
                                                   : Localization.LocalizeString("Selected 4 faces.", 627));
                    break;
                case 5:
                    RhinoApp.WriteLine(CommandMode.Extract == mode
                                           ? Localization.LocalizeString("Extracted 5 faces.", 276)
                                           : CommandMode.Collapse == mode
                                               ? Localization.LocalizeString("Collapsed 5 faces.", 316)
                                               : CommandMode.CopyFaces == mode
                                                   ? Localization.LocalizeString("Copied 5 faces.", 578)
                                                   : Localization.LocalizeString("Selected 5 faces.", 628));
                    break;
                case 6:
                    RhinoApp.WriteLine(CommandMode.Extract == mode
                                           ? Localization.LocalizeString("Extracted 6 faces.", 277)
                                           : CommandMode.Collapse == mode
                                               ? Localization.LocalizeString("Collapsed 6 faces.", 317)
                                               : CommandMode.CopyFaces == mode
                                                   ? Localization.LocalizeString("Copied 6 faces.", 579)
                                                   : Localization.LocalizeString("Selected 6 faces.", 629));
                    break;
                case 7:
                    RhinoApp.WriteLine(CommandMode.Extract == mode
                                           ? Localization.LocalizeString("Extracted 7 faces.", 278)
                                           : CommandMode.Collapse == mode
                                               ? Localization.LocalizeString("Collapsed 7 faces.", 318)
                                               : CommandMode.CopyFaces == mode
                                                   ? Localization.LocalizeString("Copied 7 faces.", 580)
                                                   : Localization.LocalizeString("Selected 7 faces.", 630));
                    break;
                case 8:
                    RhinoApp.WriteLine(CommandMode.Extract == mode
                                           ? Localization.LocalizeString("Extracted 8 faces.", 279)
                                           : CommandMode.Collapse == mode
                                               ? Localization.LocalizeString("Collapsed 8 faces.", 319)
                                               : CommandMode.CopyFaces == mode
                                                   ? Localization.LocalizeString("Copied 8 faces.", 581)
                                                   : Localization.LocalizeString("Selected 8 faces.", 631));
                    break;
                case 9:
                    RhinoApp.WriteLine(CommandMode.Extract == mode
                                           ? Localization.LocalizeString("Extracted 9 faces.", 280)
                                           : CommandMode.Collapse == mode
                                               ? Localization.LocalizeString("Collapsed 9 faces.", 320)
                                               : CommandMode.CopyFaces == mode
                                                   ? Localization.LocalizeString("Copied 9 faces.", 582)
                                                   : Localization.LocalizeString("Selected 9 faces.", 632));
                    break;
                // Counts of 10 or more, and negative counts, land here and are formatted into the
                // plural text.
                default:
                    if (CommandMode.Extract == mode)
                    {
                        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Extracted {0} faces.", 281), count));
                    }
                    else if (CommandMode.Collapse == mode)
                    {
                        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Collapsed {0} faces.", 321), count));
                    }
                    else if (CommandMode.CopyFaces == mode)
                    {
                        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Copied {0} faces.", 583), count));
                    }
                    else
                    {
                        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Selected {0} faces.", 633), count));
                    }
                    break;
            }
        }
        /// <summary>
        /// Persisted comparison direction, passed to the view model as isGreaterThan and to mesh
        /// collapsing; it reads as false when the setting was never stored.
        /// </summary>
        bool SelectFacesBy
        {
            get { return Settings.GetBool("Select faces by", false); }
            set { Settings.SetBool("Select faces by", value); }
        }
        /// <summary>
        /// Persisted edge length under the key EdgeLength; it reads as -1.0 until a successful run
        /// stores the view model's value.
        /// </summary>
        double EdgeLength
        {
            get { return Settings.GetDouble(nameof(EdgeLength), -1.0); }
            set { Settings.SetDouble(nameof(EdgeLength), value); }
        }

        /// <summary>
        /// Adds each listed face to the object's sub-object selection, stopping at the first call
        /// that returns zero or less; an empty list fails before anything is selected. The view is
        /// redrawn even after a partial failure, so faces selected before the failing one are
        /// shown.
        /// </summary>
        public static Result SelectMeshFaces(RhinoDoc doc, ObjRef obj, List<int> facesToExtract)
        {
            if (null == doc || null == obj || 0 == facesToExtract.Count)
                return Result.Failure;
            int rc = 1;
            for (int i = 0; i < facesToExtract.Count && rc > 0; i++)
            {
                ComponentIndex ci = new ComponentIndex(ComponentIndexType.MeshFace, facesToExtract[i]);
                rc = obj.Object().SelectSubObject(ci, true, true, true);
            }
            doc.Views.Redraw();

            // Only the last call's result is checked, which is the failing one when the loop
            // stopped early.
            if (rc <= 0)
                return Result.Failure;

            return Result.Success;
        }

        /// <summary>
        /// Collapses faces of the picked mesh by comparing edges to maxEdgeLength in the direction
        /// chosen by SelectFacesBy, then replaces the document object with the changed mesh.
        /// </summary>
        Result CollapseFacesByEdgeLength(RhinoDoc doc, ObjRef obj, double maxEdgeLength)
        {
            if (null == doc || null == obj)
                return Result.Failure;

            Mesh mesh = obj.Mesh();
            if (null == mesh)
                return Result.Failure;

            int count = mesh.CollapseFacesByEdgeLength(SelectFacesBy, maxEdgeLength);
            // When no face collapsed or the result is invalid, nothing is reported or replaced and
            // the command fails.
            if (mesh.IsValid && count > 0)
            {
                ReportDetailsToUser(count, Mode);

                doc.Objects.Replace(obj.ObjectId, mesh);
                doc.Views.Redraw();
                return Result.Success;
            }

            return Result.Failure;
        }

        /// <summary>
        /// A copy of the mesh keeps only the listed faces and is added as a new selected object, or
        /// as one object per disjoint piece when splitOutput is set. Outside CopyFaces mode, those
        /// faces are removed from the original, which then replaces the object. An empty list fails
        /// at once.
        /// </summary>
        public static Result ExtractMeshFaces(RhinoDoc doc, ObjRef obj, List<int> facesToExtract, CommandMode mode, bool splitOutput = false)
        {
            if (null == doc || null == obj || 0 == facesToExtract.Count)
                return Result.Failure;

            // Reference objects don't pass their attributes on; the new meshes get the document's
            // default attributes instead.
            ObjectAttributes attributes = obj.Object().Attributes;
            if (obj.Object().IsReference)
                attributes = doc.CreateDefaultAttributes();

            Mesh origMesh = obj.Mesh();
            if (null == attributes || null == origMesh)
                return Result.Failure;

            Mesh dupMesh = new Mesh();
            dupMesh.CopyFrom(origMesh);

            // Sorts the caller's list in place, since BinarySearch below needs it sorted. For a
            // five-face mesh listing [3, 1], the list becomes [1, 3] and faces 0, 2 and 4 are
            // queued for deletion from the copy.
            facesToExtract.Sort();
            List<int> facesToDelete = new List<int>();
            for (int i = 0, count = origMesh.Faces.Count; i < count; i++)
            {
                if (facesToExtract.BinarySearch(i) < 0) //not found
                    facesToDelete.Add(i);
            }
            dupMesh.Faces.DeleteFaces(facesToDelete);

            // In CopyFaces mode the original keeps every face, so only the new object is added.
            if (CommandMode.CopyFaces != mode)
                origMesh.Faces.DeleteFaces(facesToExtract);

            // Both meshes must be valid before anything is reported or written to the document.
            if (origMesh.IsValid && dupMesh.IsValid)
            {
                ReportDetailsToUser(facesToExtract.Count, mode);
                if (!splitOutput)
                {
                    Guid objId = doc.Objects.AddMesh(dupMesh, attributes);
                    doc.Objects.Select(objId);
                }
                else
                {
                    // Each connected piece of the copy becomes its own selected object with the
                    // same attributes.
                    Mesh[] pieces = dupMesh.SplitDisjointPieces();
                    for (int i = 0, count = pieces.Length; i < count; i++)
                    {
                        Guid objId = doc.Objects.AddMesh(pieces[i], attributes);
                        doc.Objects.Select(objId);
                    }
                }

                if (CommandMode.CopyFaces != mode)
                    doc.Objects.Replace(obj.ObjectId, origMesh);
                doc.Views.Redraw();
            }

            return Result.Success;
        }

        /// <summary>
        /// Picks one mesh, runs the view model over it, and on success saves its choices and
        /// dispatches on Mode.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // select mesh
            const ObjectType filter = ObjectType.Mesh;
            Mesh mesh;
            ObjRef meshRef;
            GetObject go = new GetObject();
            go.SetCommandPrompt(Localization.LocalizeString("Select mesh", 495));
            go.GeometryFilter = filter;
            // A cancelled or empty pick ends the command with Cancel.
            if (go.Get() == GetResult.Object && go.Objects().Length > 0)
            {
                meshRef = go.Object(0);
                if (null == meshRef)
                    return Result.Failure;
                mesh = meshRef.Mesh();
                if (null == mesh)
                    return Result.Failure;

                doc.Objects.UnselectAll();
                doc.Views.Redraw();
            }
            else
                return Rhino.Commands.Result.Cancel;

            // The same list object goes to the view model and later to ExtractMeshFaces or
            // SelectMeshFaces, so whatever faces it holds after the view model returns are the
            // ones acted on.
            List<int> facesToExtract = new List<int>(mesh.Faces.Count);

            RhinoApp.SetCommandPrompt(string.Empty);

            bool isGreaterThan = SelectFacesBy;
            var vm = new ExtractMeshFacesByEdgeLengthViewModel(doc, mesh, facesToExtract, isGreaterThan, Mode, EdgeLength);
            vm.UpdateView();

            // Scripted runs use the view model's command-line path, others the dialog; a
            // non-Success result is returned as is, with no settings saved.
            Result rc = RunMode.Scripted == mode ? vm.CommandLine() : vm.Dialog();
            if (rc == Result.Success)
            {
                // GreaterThan is an integer here, and any nonzero value is stored as true.
                SelectFacesBy = vm.GreaterThan != 0;
                EdgeLength = vm.EdgeLength;
                Mode = vm.Mode;
                switch (Mode)
                {
                    case CommandMode.Collapse:
                        rc = CollapseFacesByEdgeLength(doc, meshRef, vm.EdgeLength);
                        break;
                    case CommandMode.Border:
                        // Border mode makes no mesh change in this method; the view model adds its
                        // lines using the picked object's attributes.
                        rc = vm.AddDisplayLinesToDoc(meshRef.Object().Attributes);
                        break;
                    case CommandMode.Extract:
                    case CommandMode.CopyFaces:
                        // Extract and CopyFaces share one path with splitOutput left false, so
                        // this command always outputs a single mesh.
                        rc = ExtractMeshFaces(doc, meshRef, facesToExtract, Mode);
                        break;
                    case CommandMode.SelectFaces:
                        rc = SelectMeshFaces(doc, meshRef, facesToExtract);
                        break;
                    default:
                        rc = Result.Failure;
                        break;
                }
            }

            return rc;
        }
    }

    /// <summary>
    /// Same command under another name, starting in Collapse mode.
    /// </summary>
    public class CollapseMeshFacesByEdgeLengthCommand : ExtractMeshFacesByEdgeLengthCommand
    {
        public override string EnglishName => LOC.COMMANDNAME("CollapseMeshFacesByEdgeLength");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            Mode = CommandMode.Collapse;
            return base.RunCommand(doc, mode);
        }
    }

    /// <summary>
    /// Same command under another name, starting in SelectFaces mode.
    /// </summary>
    public class SelectMeshFacesByEdgeLengthCommand : ExtractMeshFacesByEdgeLengthCommand
    {
        public override string EnglishName => LOC.COMMANDNAME("SelMeshFacesByEdgeLength");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            Mode = CommandMode.SelectFaces;
            return base.RunCommand(doc, mode);
        }
    }
}
