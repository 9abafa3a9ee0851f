/*
 * Draws the fillet preview for a FilletEdgeCommand. The command's preview breps are drawn as black
 * wires, with a light-gray shade in shaded modes. Every edge the command's tethers pick gets a
 * thick translucent highlight. The conduit only reads state owned by the command (inputObjRef,
 * previewBreps, Tethers and UnselectedEdgeIndices). It also hides the command's input object so
 * that the preview stands in its place.
 */
namespace Commands.Commands.FilletEdge
{
    using Rhino.Display;
    using System.Drawing;
    internal class FilletEdgePreviewConduit : DisplayConduit
    {
        FilletEdgeCommand m_command;
        public FilletEdgePreviewConduit(FilletEdgeCommand command)
        {
            m_command = command;
        }

        protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
        {
            if (m_command.inputObjRef != null)
            {
                // Including the input brep's box in the scene bounds keeps the preview around it
                // from being clipped.
                e.IncludeBoundingBox(m_command.inputObjRef.Brep().GetBoundingBox(false));
            }
        }

        protected override void PreDrawObject(DrawObjectEventArgs e)
        {
            // Without preview breps nothing is drawn, not even the edge highlights, and the input
            // object stays visible.
            if (m_command.previewBreps == null)  { return; }

            foreach (var brep in m_command.previewBreps)
            {
                e.Display.DrawBrepWires(brep, System.Drawing.Color.Black);
                // Shading is skipped in the Wireframe and Ghosted modes, which are matched by
                // their English mode name.
                if (e.Display.DisplayPipelineAttributes.EnglishName != "Wireframe" && e.Display.DisplayPipelineAttributes.EnglishName != "Ghosted")
                {
                    var mat = new DisplayMaterial(System.Drawing.Color.LightGray, System.Drawing.Color.White, System.Drawing.Color.White, System.Drawing.Color.Black, 30.0, 0.0);
                    e.Display.DrawBrepShaded(brep, mat);
                }
            }

            var pen = new DisplayPen()
            {
                Color = Color.FromArgb(64, Rhino.ApplicationSettings.AppearanceSettings.SelectedObjectColor),
                Thickness = 3,
            };

            foreach (var tether in m_command.Tethers)
            {
                if (tether is Rhino.UI.Tether.BrepEdgeTether edgeTether) //display preview highlight
                {
                    e.Display.DrawCurve(edgeTether.Edge.ToNurbsCurve(), pen);
                }
                if (tether is Rhino.UI.Tether.BrepFaceTether faceTether)
                {
                    foreach (var edgeindex in faceTether.Face.AdjacentEdges())
                    {
                        // A face tether highlights every edge of its face except those listed as
                        // unselected.
                        if (m_command.UnselectedEdgeIndices.Contains(edgeindex))
                            continue;
                        e.Display.DrawCurve(faceTether.Face.Brep.Edges[edgeindex].ToNurbsCurve(), pen);
                    }
                }
            }

            if(m_command.inputObjRef == null)
            {
                return;
            }

            // The input object is matched by runtime serial number and is not drawn, so only the
            // preview shows in its place.
            if(e.RhinoObject.RuntimeSerialNumber == m_command.inputObjRef.RuntimeSerialNumber)
            {
                e.DrawObject = false;
            }
        }
        protected override void PostDrawObjects(DrawEventArgs e)
        {
            base.PostDrawObjects(e);
        }
        protected override void ObjectCulling(CullObjectEventArgs e)
        {
            
        }
    }

}
