using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Tether;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands.FilletEdge
{
    /// <summary>
    /// Fillets the picked edges of one brep with one radius. Each picked edge gets a tether; a
    /// picked face fillets every edge around it but those picked again. The preview shows in place
    /// of the brep while the radius is edited on the command line or in the tethered form.
    /// </summary>
    [CommandStyle(Style.ScriptRunner)]
    public class FilletEdgeCommand : Command
    {
        internal readonly MultiEdgeRadiusTether RadiusTether = new MultiEdgeRadiusTether();
        internal TetherCollection Tethers => RadiusTether.Tethers;
        public List<int> UnselectedEdgeIndices = new List<int>();

        internal Brep[] previewBreps;
        internal ObjRef inputObjRef;

        public override string EnglishName => "FilletEdge";

        double Radius { get => Settings.GetDouble("Radius", 1.0); set => Settings.SetDouble("Radius", value); }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // The same instance serves every run, so the previous run's picks are cleared first.
            Tethers.Clear();
            UnselectedEdgeIndices.Clear();
            previewBreps = null;
            inputObjRef = null;
            RadiusTether.Radius = Radius;
            var cmdResult = Result.Success;
            var preview = new FilletEdgePreviewConduit(this) { Enabled = true };

            var radiusForm = new FilletEdgeTetheredForm(RadiusTether) { Owner = RhinoEtoApp.MainWindow };
            RadiusTether.PropertyChanged += RadiusTether_PropertyChanged;
            RadiusTether.Visible = true;
            radiusForm.Show();

            for (; ; )
            {
                var go = new GetObject();
                go.SetCommandPrompt("Select edges to fillet");
                go.GeometryFilter = ObjectType.EdgeFilter | ObjectType.Surface;
                var radiusOption = new OptionDouble(RadiusTether.Radius, 0.005, 100);
                go.AddOptionDouble("Radius", ref radiusOption);
                go.AcceptNothing(true);
                // An edge already picked is picked again to drop it, so pre-selection stays off.
                go.DisablePreSelect();
                var res = go.Get();
                if (res == GetResult.Option)
                {
                    RadiusTether.Radius = radiusOption.CurrentValue;
                    continue;
                }
                if (res == GetResult.Nothing)
                    break;
                if (res != GetResult.Object)
                {
                    cmdResult = Result.Cancel;
                    break;
                }

                var picked = go.Object(0);
                if (inputObjRef != null && picked.ObjectId != inputObjRef.ObjectId)
                {
                    RhinoApp.WriteLine("Edges to fillet must be of one object.");
                    continue;
                }
                inputObjRef = inputObjRef ?? new ObjRef(picked.Object());
                var edge = picked.Edge();
                if (edge != null)
                {
                    // An edge around a picked face is taken out of (or put back into) that face's edges.
                    var faceTether = Tethers.OfType<BrepFaceTether>().FirstOrDefault(t => t.Face.AdjacentEdges().Contains(edge.EdgeIndex));
                    if (faceTether != null && !RadiusTether.Contains(edge))
                    {
                        if (!UnselectedEdgeIndices.Remove(edge.EdgeIndex))
                            UnselectedEdgeIndices.Add(edge.EdgeIndex);
                    }
                    else
                        RadiusTether.Toggle(edge);
                }
                else if (picked.Face() is BrepFace face)
                {
                    var faceTether = Tethers.OfType<BrepFaceTether>().FirstOrDefault(t => t.Face.FaceIndex == face.FaceIndex);
                    if (faceTether != null)
                        Tethers.Remove(faceTether);
                    else
                        Tethers.Add(new BrepFaceTether(face));
                }
                ComputePreviewBreps();
                doc.Views.Redraw();
            }

            var edges = SelectedEdgeIndices();
            if (cmdResult == Result.Success && edges.Count == 0)
                cmdResult = Result.Nothing;
            else if (cmdResult == Result.Success && previewBreps == null)
            {
                RhinoApp.WriteLine("Unable to fillet the selected edges.");
                cmdResult = Result.Failure;
            }
            else if (cmdResult == Result.Success)
            {
                doc.Objects.Replace(inputObjRef, previewBreps[0]);
                Radius = RadiusTether.Radius;
            }

            RadiusTether.PropertyChanged -= RadiusTether_PropertyChanged;
            // Closing the tethers also closes the form bound to them; the lists are then cleared
            // so the conduit draws no more edges.
            Tethers.CloseAll();
            RadiusTether.Close();
            Tethers.Clear();
            UnselectedEdgeIndices.Clear();
            preview.Enabled = false;
            inputObjRef = null;
            previewBreps = null;
            doc.Views.Redraw();
            return cmdResult;
        }

        private void RadiusTether_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(MultiEdgeRadiusTether.Radius))
            {
                ComputePreviewBreps();
                RhinoDoc.ActiveDoc?.Views.Redraw();
            }
        }

        /// <summary>The picked edges, and the edges around the picked faces but those taken out.</summary>
        List<int> SelectedEdgeIndices()
        {
            var edges = new List<int>();
            foreach (var tether in Tethers)
            {
                if (tether is BrepEdgeTether edgeTether)
                    edges.Add(edgeTether.Edge.EdgeIndex);
                if (tether is BrepFaceTether faceTether)
                    edges.AddRange(faceTether.Face.AdjacentEdges().Where(i => !UnselectedEdgeIndices.Contains(i)));
            }
            return edges.Distinct().ToList();
        }

        /// <summary>The input brep with the selected edges filleted at the tether's radius; null when it cannot be made.</summary>
        void ComputePreviewBreps()
        {
            var edges = SelectedEdgeIndices();
            var brep = inputObjRef?.Brep();
            if (brep == null || edges.Count == 0)
            {
                previewBreps = null;
                return;
            }
            var radii = edges.Select(i => RadiusTether.Radius).ToList();
            var doc = inputObjRef.Document;
            previewBreps = Brep.CreateFilletEdges(brep, edges, radii, radii, BlendType.Fillet, RailType.RollingBall, true, doc.ModelAbsoluteTolerance, doc.ModelAngleToleranceRadians);
            if (previewBreps != null && previewBreps.Length == 0)
                previewBreps = null;
        }
    }
}
