/*
 * Builds a hidden line drawing of Grasshopper geometry as seen from a given view and splits the
 * resulting segments into visible and hidden curve lists. Each curve comes with the index of its
 * source input and a text description of its edge type. Solving is manual by default:
 * ExpireSolution records AwaitingTrigger, SolveInstance does nothing unless AutoCompute or
 * ComputeOverride is set, and AfterSolveInstance clears ComputeOverride, so each override covers a
 * single solve. AddGeometry flattens groups and block instances recursively and tags every piece
 * with the index of its top-level input.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Rhino.DocObjects;
using Rhino.Geometry;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Display.Params;
using CurveComponents.Properties;
using GH_IO.Serialization;

namespace CurveComponents
{
    public class Make2DComponent : GH_Component
    {
        public Make2DComponent()
            : base("Make2D", "Make2D", "Create a hidden line drawing from geometry", "Display", "Dimensions")
        {
            // Manual mode is the default at construction, and Read restores it when a file lacks
            // the saved flag.
            AutoCompute = false;
        }

        public override void CreateAttributes()
        {
            // The attributes object is created only on the first call and reused after that.
            if (m_attributes == null)
            {
                m_attributes = new Make2DComponentAttributes(this);
            }
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddGeometryParameter("Geometry", "G", "Geometry to include (Breps, Meshes and Curves only).", GH_ParamAccess.list);

            pManager.AddPlaneParameter("Clipping Planes", "C", "Optional clipping planes.", GH_ParamAccess.list);


            pManager.AddParameter(new Param_ModelView(), "View", "V", "Make2D projection details", GH_ParamAccess.item);
            pManager.AddBooleanParameter("Tangent Edges", "Te", "Whether or not to compute tangent edges.", GH_ParamAccess.item, false);
            pManager.AddBooleanParameter("Tangent Seams", "Ts", "Whether or not to compute tangent seams.", GH_ParamAccess.item, false);

            // Only the clipping planes are optional; failing to read geometry, view or either
            // tangent flag ends the solve without output.
            pManager[1].Optional = true;

        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Visible curves", "V", "List of visible curves", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Visible index", "Vi", "For each visible curve, index of source object", GH_ParamAccess.list);
            pManager.AddTextParameter("Visible type", "Vt", "For each visible curve, type description", GH_ParamAccess.list);

            pManager.AddCurveParameter("Hidden curves", "H", "List of hidden curves", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Hidden index", "Hi", "For each hidden curve, index of source object", GH_ParamAccess.list);
            pManager.AddTextParameter("Hidden type", "Ht", "For each hidden curve, type description", GH_ParamAccess.list);
        }

        /// <summary>
        /// AutoCompute is the persisted menu toggle. ComputeOverride allows one solve while in
        /// manual mode. AwaitingTrigger is true when an expiry happened in manual mode and no solve
        /// has run since.
        /// </summary>
        public bool AutoCompute { get; set; }
        public bool ComputeOverride { get; set; }
        public bool AwaitingTrigger { get; private set; }
        /// <summary>
        /// The flag is set before the base call so it is already true by the time the resulting
        /// solve runs and skips.
        /// </summary>
        public override void ExpireSolution(bool recompute)
        {
            if(!AutoCompute)
                AwaitingTrigger = true;
            base.ExpireSolution(recompute);
        }
        public override Guid ComponentGuid => new Guid(@"{96E40F6B-BA46-4102-BF15-EBF90471F4A0}");
        public override GH_Exposure Exposure => GH_Exposure.quinary;



        protected override System.Drawing.Bitmap Internal_Icon_24x24 => Resources.Make2D_24x24;

        /// <summary>
        /// Returns how many leaf objects were added to hlr. Every leaf from a nested group or
        /// instance receives the same index, that of the top-level input item.
        /// </summary>
        private int AddGeometry(HiddenLineDrawingParameters hlr, IGH_GeometricGoo goo, int index, Transform xform)
        {
            int added = 0;
            if (goo is null)
                return 0;
            else if (goo is GH_InstanceReference ghInst)
            {
                var def = ghInst.InstanceDefinition;
                if (def is not null && def.Objects != null)
                {
                    // Composing as xform times ModelTransform applies the instance's own placement
                    // first, then the enclosing transform. For a block nested inside a block, the
                    // inner placement is applied before the outer one.
                    var x = xform * ghInst.ModelTransform;
                    foreach(var o in def.Objects)
                    {
                        var geo = o?.Geometry as IGH_GeometricGoo;
                        if (geo is not null)
                            added += AddGeometry(hlr, geo, index, x);
                    }
                }
                return added;
            }
            else if (goo is GH_GeometryGroup ghGroup)
            {
                foreach (var o in ghGroup.Objects)
                {
                    if (o is not null)
                    {
                        IGH_GeometricGoo g = o;
                        added += AddGeometry(hlr, g, index, xform);
                    }
                }
                return added;
            }

            Rhino.Geometry.GeometryBase ghGeo = null;
            // A SubD is converted to a Brep before being added; every other type goes through the
            // generic conversion.
            if (goo is GH_SubD ghSubD)
                ghGeo = ghSubD.Value.ToBrep();
            else
                ghGeo = GH_Convert.ToGeometryBase(goo);

            if (ghGeo is null)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Data of type {goo!.TypeName} could not be converted into Rhino geometry.");
                return 0;
            }

            // The index passed here becomes the source object's Tag, which is read back from each
            // output segment below.
            if (!hlr.AddGeometry(ghGeo, xform, index))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Geometry of type {ghGeo.GetType().Name} is not supported for hidden line drawings.");
                return 0;
            }

            return 1;
        }

        protected override void SolveInstance(IGH_DataAccess access)
        {
            // In manual mode the solve returns before reading any input, so the outputs are left
            // unset for this iteration.
            if (!AutoCompute && !ComputeOverride)
            {
                access.DisableGapLogic();
                return;
            }
            AwaitingTrigger = false;

            var inGeometry = new List<IGH_GeometricGoo>();
            var clippingPlanes = new List<Plane>();
            ViewportInfo? view = null;
            bool tangent_edges = false;
            bool tangent_seams = false;

            if (!access.GetDataList(0, inGeometry)) return;
            if (!access.GetData(2, ref view)) return;
            if (!access.GetData(3, ref tangent_edges)) return;
            if (!access.GetData(4, ref tangent_seams)) return;

            // The return value is ignored because the clipping planes are optional; with none
            // supplied the list stays empty.
            access.GetDataList(1, clippingPlanes);

            if (inGeometry.Count == 0)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Geometry list is empty.");
                return;
            }

            var hlr = new HiddenLineDrawingParameters
            {
                AbsoluteTolerance = DocumentTolerance(),
                IncludeTangentEdges = tangent_edges,
                IncludeTangentSeams = tangent_seams
            };

            hlr.SetViewport(view);

            foreach(var clipping_plane in clippingPlanes)
                hlr.AddClippingPlane(clipping_plane);

            var addedObjectsCount = 0;
            // The index starts at -1 and is incremented before use, so the first input gets 0.
            // Null inputs still consume an index, which keeps the indices aligned with input
            // positions.
            var objectIndex = -1;
            foreach (var geo in inGeometry)
            {
                ++objectIndex;
                addedObjectsCount += AddGeometry(hlr, geo, objectIndex, Rhino.Geometry.Transform.Identity);
            }

            hlr.Flatten = true;

            // If nothing could be added, for example when every item failed conversion, no outputs
            // are set and only the warnings remain.
            if (addedObjectsCount > 0)
            {
                // The computation takes the solution's cancellation token; a null result is
                // reported as an error and stops the solve.
                var hlines = HiddenLineDrawing.Compute(hlr, true, null, access.SolutionToken());
                if (hlines is null)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Hidden line drawing failed to compute.");
                    return;
                }

                var visibleCurves = new List<Curve>();
                var hiddenCurves = new List<Curve>();
                var visibleObjectIndex = new List<int>();
                var hiddenObjectIndex = new List<int>();
                var visibleDescriptions = new List<string>();
                var hiddenDescriptions = new List<string>();
                foreach (var segment in hlines.Segments)
                {
                    // Segments with a negative index or Unset visibility are skipped, so no output
                    // entry is produced for them.
                    if (segment.Index >= 0)
                    {
                        if (segment.SegmentVisibility != Rhino.Geometry.HiddenLineDrawingSegment.Visibility.Unset)
                        {
                            var silhouetteType = segment.ParentCurve.SilhouetteType;
                            var visibility = segment.SegmentVisibility;
                            var sourceIndex = -1;
                            var sourceObject = segment.ParentCurve.SourceObject;
                            if (sourceObject is not null)
                                sourceIndex = (int)sourceObject.Tag;

                            var descriptions = new List<string>();

                            // Descriptions are joined in this fixed order. A clipped boundary edge
                            // reads "Boundary, Clipped", and a silhouette along a crease reads
                            // "Silhouette, Crease".
                            if (segment.IsSceneSilhouette)
                                descriptions.Add("Silhouette");
                            if (silhouetteType.HasFlag(SilhouetteType.Boundary))
                                descriptions.Add("Boundary");
                            if (silhouetteType.HasFlag(SilhouetteType.Crease) || silhouetteType.HasFlag(SilhouetteType.CreaseHidden))
                                descriptions.Add("Crease");
                            if (silhouetteType.HasFlag(SilhouetteType.Tangent) || silhouetteType.HasFlag(SilhouetteType.TangentHidden))
                                descriptions.Add("Tangent");
                            if (silhouetteType.HasFlag(SilhouetteType.Seam))
                                descriptions.Add("Seam");
                            if (silhouetteType.HasFlag(SilhouetteType.Section))
                                descriptions.Add("Section");
                            if (visibility.HasFlag(HiddenLineDrawingSegment.Visibility.Clipped))
                                descriptions.Add("Clipped");

                            // A segment with none of the above flags, such as a plain curve edge,
                            // is labelled Wire.
                            if (descriptions.Count == 0)
                                descriptions.Add("Wire");

                            // Clipped segments go to the visible lists together with Visible ones.
                            // Any other visibility value matches no case and is dropped after its
                            // description is built.
                            switch (visibility)
                            {
                                case HiddenLineDrawingSegment.Visibility.Hidden:
                                    hiddenCurves.Add(segment.CurveGeometry.DuplicateCurve());
                                    hiddenObjectIndex.Add(sourceIndex);
                                    hiddenDescriptions.Add(string.Join(", ", descriptions));
                                    break;
                                case HiddenLineDrawingSegment.Visibility.Visible:
                                case HiddenLineDrawingSegment.Visibility.Clipped:
                                    visibleCurves.Add(segment.CurveGeometry.DuplicateCurve());
                                    visibleObjectIndex.Add(sourceIndex);
                                    visibleDescriptions.Add(string.Join(", ", descriptions));
                                    break;
                            }
                        }
                    }
                }

                // The three lists of each group are parallel: entry i of the curves matches entry
                // i of the index and type lists.
                access.SetDataList(0, visibleCurves);
                access.SetDataList(1, visibleObjectIndex);
                access.SetDataList(2, visibleDescriptions);
                access.SetDataList(3, hiddenCurves);
                access.SetDataList(4, hiddenObjectIndex);
                access.SetDataList(5, hiddenDescriptions);
            }
        }

        protected override void AfterSolveInstance()
        {
            // Clearing the override after every solve means the next expiry in manual mode waits
            // for a new trigger again.
            ComputeOverride = false;
        }

        protected override void AppendAdditionalComponentMenuItems(ToolStripDropDown menu)
        {
            GH_DocumentObject.Menu_AppendItem(menu, "Automatic", AutomaticClicked, true, AutoCompute);
        }

        /// <summary>
        /// Records undo, flips the mode and refreshes the layout. If an expiry was pending and the
        /// component is now automatic, it forces one solve through ComputeOverride; otherwise it
        /// only redraws.
        /// </summary>
        private void AutomaticClicked(object sender, EventArgs e)
        {
            RecordUndoEvent("Automatic Make2D solution");
            AutoCompute = !AutoCompute;
            Attributes.ExpireLayout();
            if (AwaitingTrigger && AutoCompute)
            {
                ComputeOverride = true;
                ExpireSolution(true);
                return;
            }
            OnDisplayExpired(true);
        }

        public override bool Write(GH_IWriter writer)
        {
            writer.SetBoolean("AutoComputeMake2D", AutoCompute);
            return base.Write(writer);
        }

        public override bool Read(GH_IReader reader)
        {
            // Files saved without the key load in manual mode rather than keeping whatever value
            // the component already had.
            AutoCompute = false; // set to default value
            if (reader.ItemExists("AutoComputeMake2D"))
            {
                AutoCompute = reader.GetBoolean("AutoComputeMake2D");
            }
            return base.Read(reader);
        }
    }

}
