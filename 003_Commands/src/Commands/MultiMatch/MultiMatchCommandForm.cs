/*
 * Provides the UI and display pieces the matching command relies on. A corner form's OK and Cancel
 * buttons end the edge-picking loop by posting a result to the get in progress. An edge tether
 * holds one edge's continuity, starting at G2, and raises change notification when it is set. A
 * display conduit draws the preview surface and highlights tethered edges, and it hides the
 * original object while a preview exists.
 */
using System;
using Eto.Forms;
using Eto.Drawing;
using Rhino;
using Rhino.UI;
using Rhino.Runtime;
using Eto.Serialization.Xaml;
using Rhino.UI.Tether;
using Rhino.Input.Custom;
using System.Linq;
using Rhino.Input;

namespace Commands.Commands.MultiMatch
{
    class MultiMatchCommandForm : TetheredForm
    {
        SegmentedButton interiorPoints;
        public MultiMatchCommandForm(Tether viewModel) : base(viewModel)
        {
            interiorPoints = new SegmentedButton();
            HostUtils.GetCurrentProcessInfo(out string product, out var version);
            var buttonOk = new Button { Text = "OK" };
            var buttonCancel = new Button { Text = "Cancel" };
            buttonOk.Click += OkButton_Click;
            buttonCancel.Click += CancelButton_Click;

            var noneButton = new ButtonSegmentedItem { Text = "None" };
            var smoothButton = new ButtonSegmentedItem { Text = "Smooth" };
            var rigidButton = new ButtonSegmentedItem { Text = "Rigid" };
            interiorPoints.Items.Add(noneButton);
            interiorPoints.Items.Add(smoothButton);
            interiorPoints.Items.Add(rigidButton);
            interiorPoints.SelectionMode = SegmentedSelectionMode.Single;
            var buttonLayout = new StackLayout
            {
                Padding = new Eto.Drawing.Padding(3),
                Orientation = Orientation.Horizontal,
                Items = { buttonOk, buttonCancel }
            };
            Content = new StackLayout
            {
                Padding = new Eto.Drawing.Padding(3),
                Orientation = Orientation.Vertical,
                Items = { interiorPoints, buttonLayout }
            };
        }
        void CancelButton_Click(object sender, EventArgs e)
        {
            // Posts Cancel to the get in progress, so the edge loop takes its cancel branch and
            // the document is not changed.
            GetBaseClass.PostCustomMessage(GetResult.Cancel);
        }
        void OkButton_Click(object sender, EventArgs e)
        {
            // Posts Nothing, which the edge loop treats like Enter: picking ends and the preview
            // is committed.
            GetBaseClass.PostCustomMessage(GetResult.Nothing);
        }
    }




    class MultiMatchEdgeTether : BrepEdgeTether
    {
        // Fields 
        private Eto.Forms.RelayCommand<Rhino.Geometry.NurbsMultiMatcher.EdgeContinuityOption> _continuityCommand;

        /// <summary>
        /// Exposed as ICommand so the G0/G1/G2 segments in MultiMatchTetheredForm can bind to it;
        /// executing it with a segment's parameter assigns Continuity.
        /// </summary>
        public System.Windows.Input.ICommand ContinuityCommand => _continuityCommand;
        // Methods 
        private void Execute(Rhino.Geometry.NurbsMultiMatcher.EdgeContinuityOption continuity) => this.Continuity = continuity;
        /// <summary>
        /// New edge tethers start at G2 until a segment is clicked.
        /// </summary>
        private Rhino.Geometry.NurbsMultiMatcher.EdgeContinuityOption m_continuity = Rhino.Geometry.NurbsMultiMatcher.EdgeContinuityOption.G2;


        // Constructors 
        public MultiMatchEdgeTether(Rhino.Geometry.BrepEdge edge) : base(edge)
        {
            _continuityCommand = new Eto.Forms.RelayCommand<Rhino.Geometry.NurbsMultiMatcher.EdgeContinuityOption>(Execute);
        }

        public Rhino.Geometry.NurbsMultiMatcher.EdgeContinuityOption Continuity
        {
            get => m_continuity;
            // The change notification raised here is what the command listens for to solve again
            // and redraw.
            set => SetProperty(value, ref m_continuity);
        }
    }

    class MultiMatchPreviewConduit : Rhino.Display.DisplayConduit
    {
        MultiMatchCommand m_command;

        public MultiMatchPreviewConduit(MultiMatchCommand command)
        {
            m_command = command;
        }

        protected override void CalculateBoundingBox(Rhino.Display.CalculateBoundingBoxEventArgs e)
        {
            // Adds the input brep's box so the preview is not clipped; inputObjRef is null until a
            // surface has been picked.
            if (m_command.inputObjRef != null)
                e.IncludeBoundingBox(m_command.inputObjRef.Brep().GetBoundingBox(false));
        }

        protected override void PreDrawObject(Rhino.Display.DrawObjectEventArgs e)
        {
            if (m_command.previewSurface == null)
                return;
            else
            {

                e.Display.DrawBrepWires(m_command.previewSurface.ToBrep(), System.Drawing.Color.Black);

                // Wires are drawn in every display mode, shading only outside Wireframe and
                // Ghosted.
                if (e.Display.DisplayPipelineAttributes.EnglishName != "Wireframe" && e.Display.DisplayPipelineAttributes.EnglishName != "Ghosted")
                {
                    // Light gray diffuse with shine 30 and transparency 0, so the shaded preview
                    // is opaque.
                    var material = new Rhino.Display.DisplayMaterial(System.Drawing.Color.LightGray, System.Drawing.Color.White, System.Drawing.Color.White, System.Drawing.Color.Black, 30.0, 0.0);
                    e.Display.DrawBrepShaded(m_command.previewSurface.ToBrep(), material);
                }

                var selectedEdgePen = new Rhino.Display.DisplayPen
                {
                    Color = System.Drawing.Color.FromArgb(64, Rhino.ApplicationSettings.AppearanceSettings.SelectedObjectColor),
                    Thickness = 3f
                };

                foreach (var tether in m_command.Tethers)
                {
                    // The corner tether matches neither type test and draws nothing.
                    var edgeTether = tether as Rhino.UI.Tether.BrepEdgeTether;
                    if (edgeTether is Rhino.UI.Tether.BrepEdgeTether)
                        e.Display.DrawCurve(edgeTether.Edge.ToNurbsCurve(), selectedEdgePen);

                    var faceEdgeTether = tether as Rhino.UI.Tether.BrepFaceTether;
                    if (faceEdgeTether is Rhino.UI.Tether.BrepFaceTether)
                    {
                        // For a face tether, every adjacent edge is outlined unless its index is
                        // in UnselectedEdgeIndices.
                        var list = faceEdgeTether.Face.AdjacentEdges();
                        foreach (var faceEdgeIndex in list)
                        {
                            if (!m_command.UnselectedEdgeIndices.Contains(faceEdgeIndex))
                                e.Display.DrawCurve(faceEdgeTether.Face.Brep.Edges[faceEdgeIndex].ToNurbsCurve(), selectedEdgePen);
                        }
                    }
                }

                if (m_command.inputObjRef == null)
                    return;

                // Suppresses drawing of the original object, matched by runtime serial number, so
                // only the preview shows while one exists.
                if (e.RhinoObject.RuntimeSerialNumber == m_command.inputObjRef.RuntimeSerialNumber)
                    e.DrawObject = false;
            }
        }

        protected override void PostDrawObjects(Rhino.Display.DrawEventArgs e)
        {
            base.PostDrawObjects(e);
        }

        protected override void ObjectCulling(Rhino.Display.CullObjectEventArgs e)
        {
        }
    }
}
