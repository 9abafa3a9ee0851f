/*
 * Runs an interactive surface-matching command: the user picks a surface, then picks edges one at
 * a time, and each picked edge becomes a tether carrying its own continuity setting. After every
 * pick, and after every continuity change, the surface is solved again with NurbsMultiMatcher and
 * the result becomes the preview. Tethers, previewSurface and inputObjRef are shared with the
 * preview conduit, which reads them while the viewport draws. When picking ends with OK or Enter
 * and a preview exists, the preview replaces the picked object in the document. On every exit path
 * the tethers are closed, the conduit is disabled and the preview is disposed.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using System;
using System.Collections.Generic;

namespace Commands.Commands.MultiMatch
{
    [CommandStyle(Style.ScriptRunner)]
    public class MultiMatchCommand : Command
    {
        /// <summary>
        /// Corner tether that positions the OK/Cancel form. It also sits in Tethers, but the
        /// edge-tether type tests in ComputePreviewSurface and the conduit skip it.
        /// </summary>
        private Rhino.UI.Tether.ViewportTether ViewCornerTether;
        /// <summary>
        /// Holds the corner tether plus one MultiMatchEdgeTether per picked edge; the conduit
        /// iterates it to highlight edges.
        /// </summary>
        internal Rhino.UI.Tether.TetherCollection Tethers = new Rhino.UI.Tether.TetherCollection();
        /// <summary>
        /// Edge indices the conduit leaves out when outlining a face tether; this command only
        /// clears it.
        /// </summary>
        public List<int> UnselectedEdgeIndices = new List<int>();

        /// <summary>
        /// Latest solved surface; it stays null until a solve returns a result, and if it is
        /// non-null at the end it replaces the input.
        /// </summary>
        internal NurbsSurface previewSurface;
        internal ObjRef inputObjRef;
        bool appendSelection;

        /// <summary>
        /// NURBS form of the picked surface; every solve starts again from it rather than from the
        /// previous preview.
        /// </summary>
        NurbsSurface surfaceToAdjust;

        public MultiMatchCommand()
        {            
            Instance = this;
        }
        /// <summary>The only instance of the MultiMatchCommand command.</summary>
        public static MultiMatchCommand Instance { get; private set; }

        /// <summary>Returns the english command name.</summary>
        public override string EnglishName => "TestMultiMatch";

        private void RhinoApp_KeyboardEvent(int key)
        {
            // 16 == shift key
            if (key == 16)
                appendSelection = !appendSelection;
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // The single instance keeps its fields between runs, so state left over from a
            // previous run is reset here.
            surfaceToAdjust = null;
            Tethers.Clear();
            var cmdResult = Result.Success;
            // create the preview conduit to draw the preview surface
            // and selected edges. The conduit is enabled and disabled
            // in command scope.
            var matchPreview = new MultiMatchPreviewConduit(this) { Enabled = true };
            // we will use these to build our candidate and result geometries
            previewSurface = null;
            inputObjRef = null;
            appendSelection = false;

            // Create and show the tether.  Size and position need to be 
            // set before the Show() method is completed.
            ViewCornerTether = new Rhino.UI.Tether.ViewportTether(new Point2d(1, 1));
            var commandForm = new MultiMatchCommandForm(ViewCornerTether)
            {
                Owner = RhinoEtoApp.MainWindow,
                Width = 170,
                Height = 60
            };

            // ComputeTetherPosition uses these sizes to place the form in the corner of the active
            // viewport.
            ViewCornerTether.FormWidth = commandForm.Width;
            ViewCornerTether.FormHeight = commandForm.Height;

            Tethers.Add(ViewCornerTether);
            ViewCornerTether.ComputeTetherPosition(doc.Views.ActiveView.MainViewport);

            commandForm.Show();

            // Prompt for the input surface to adjust
            var getSurface = new GetObject();
            getSurface.GeometryFilter = ObjectType.Surface;
            getSurface.SetCommandPrompt("Select surface to adjust");
            var getRes = getSurface.Get();
            // Any result other than an object, such as Escape, gives Result.Nothing and leaves the
            // document unchanged.
            if (getRes == GetResult.Object)
            {
                inputObjRef = getSurface.Object(0);

                surfaceToAdjust = inputObjRef.Surface().ToNurbsSurface();

                var exitConditional = false;
                // Each pass picks one edge; the loop ends only through the Cancel or Nothing
                // branches below, which the form's Cancel and OK buttons also trigger.
                do
                {
                    // get edge conditionals
                    var getEdge = new GetObject();
                    getEdge.GeometryFilter = ObjectType.Curve;
                    getEdge.GeometryAttributeFilter = GeometryAttributeFilter.EdgeCurve;
                    getEdge.SetCommandPrompt("Select edge to match");
                    // Lets Enter end the loop with GetResult.Nothing, which counts as finishing
                    // successfully.
                    getEdge.AcceptNothing(true);
                    // Already-selected edges are not taken automatically, so each pass waits for a
                    // fresh pick.
                    getEdge.DisablePreSelect();
                    getEdge.Get();
                    var edgeResult = getEdge.Result();
                    if (edgeResult == GetResult.Object)
                    { //Tethered continuity form triggers
                        // A new tether starts at G2 continuity. Picking the same edge twice adds a
                        // second tether, and both are passed to the matcher as constraints.
                        var edgeTether = new MultiMatchEdgeTether(getEdge.Object(0).Edge());
                        edgeTether.PropertyChanged += Tether_PropertyChanged;

                        // No need to do anything with the form, the binding context 
                        // makes all the magic happen
                        var edgeForm = new MultiMatchTetheredForm(edgeTether);

                        edgeTether.Visible = true;
                        Tethers.Add(edgeTether);
                        // Solving at once shows the preview with the default continuity before the
                        // user changes anything.
                        ComputePreviewSurface();
                    }
                    if (edgeResult == GetResult.Cancel)
                    {
                        RhinoApp.WriteLine("Command Canceled");
                        cmdResult = Result.Cancel;
                        break;
                    }

                    if (edgeResult == GetResult.Nothing)
                    {
                        RhinoApp.WriteLine("Command Ending Successfully");
                        break;
                    }
                } while (!exitConditional);
            }
            else
                cmdResult = Result.Nothing;

            // The replacement needs both a successful end and a solved preview, so finishing
            // without picking any edge changes nothing.
            if (cmdResult == Result.Success && previewSurface != null)
            {
                var pickedFace = inputObjRef.Face();
                var inputBrep = inputObjRef.Brep();
                // For a polysurface, only the picked face is swapped.
                if (inputBrep != null && pickedFace != null && inputBrep.Faces.Count > 1)
                {
                    // Only the picked face gets the new surface; the other faces of the
                    // polysurface stay as they are.
                    var brepCopy = inputBrep.DuplicateBrep();
                    // AddSurface returns the index that ChangeSurface needs. RebuildEdges refits
                    // the face's edges to the new surface within model tolerance, and Compact
                    // drops the old surface, which no face uses any more.
                    var srfIndex = brepCopy.AddSurface(previewSurface);
                    var newFace = brepCopy.Faces[pickedFace.FaceIndex];
                    newFace.ChangeSurface(srfIndex);
                    newFace.RebuildEdges(doc.ModelAbsoluteTolerance, true, true);
                    brepCopy.Compact();
                    doc.Objects.Replace(inputObjRef, brepCopy);
                }
                else if (inputBrep != null)
                {
                    var brepFromSrf = Brep.CreateFromSurface(previewSurface);
                    // A brep rebuilt from the bare surface would lose the original face flip, so
                    // the flag is copied to keep normals pointing the same way.
                    brepFromSrf.Faces[0].OrientationIsReversed = inputBrep.Faces[0].OrientationIsReversed;
                    doc.Objects.Replace(inputObjRef, brepFromSrf);
                }
                else
                    doc.Objects.Replace(inputObjRef, previewSurface);
            }
            // Cleanup runs after success, cancel and an empty first pick alike.
            Tethers.CloseAll();
            Tethers.Clear();
            UnselectedEdgeIndices.Clear();
            matchPreview.Enabled = false;

            RhinoDoc.ActiveDoc.Views.ActiveView.Redraw();

            DisposePreviewGeometry();

            return cmdResult;
        }

        private void Tether_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only continuity changes trigger a new solve; other tether property notifications are
            // ignored.
            if (e.PropertyName == "Continuity")
            {
                ComputePreviewSurface();
                RhinoDoc.ActiveDoc.Views.ActiveView.Redraw();
            }
        }

        private void DisposePreviewGeometry()
        {
            if (previewSurface != null)
                previewSurface.Dispose();
            previewSurface = null;
        }
        private NurbsMultiMatcher Matcher;
        /// <summary>
        /// Makes two passes over Tethers. The first gives every edge-tether edge to a new matcher
        /// built from surfaceToAdjust, and the second sets each edge's continuity constraint. For
        /// example, with edges A at G0 and B at G2, the matcher gets [A, B], then EditConstraint(A,
        /// G0) and EditConstraint(B, G2). If Solve yields no surface, the previous preview stays.
        /// </summary>
        private void ComputePreviewSurface()
        {
            var unselectedEdges = new List<BrepEdge>();
            NurbsSurface resultSrf;
            foreach (var tether in Tethers)
            {
                var edgeTether = tether as MultiMatchEdgeTether;
                if (edgeTether is MultiMatchEdgeTether)
                { unselectedEdges.Add(edgeTether.Edge); }
            }

            Matcher = new NurbsMultiMatcher(surfaceToAdjust, unselectedEdges);

            foreach (var tether in Tethers)
            {
                var edgeTether = tether as MultiMatchEdgeTether;
                if (edgeTether is MultiMatchEdgeTether)
                { Matcher.EditConstraint(edgeTether.Edge.ToNurbsCurve(), edgeTether.Continuity); }
            }
            Matcher.Solve();
            resultSrf = Matcher.LastResultSurface;
            if (resultSrf != null)
            { previewSurface = resultSrf; }
        }
    }
}
