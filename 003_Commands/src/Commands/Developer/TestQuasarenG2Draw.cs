/*
 * Toggles a display conduit that draws the user's chosen meshes with the G2 shader. On the first
 * run the command prompts for meshes and shading options, copies the option values into a new
 * conduit, enables it and redraws. The conduit adds the meshes' bounding boxes to the scene and
 * draws them after the normal objects on every frame. The conduit lives in a static field, so the
 * next run finds it, disables it and clears it instead of prompting. Option values are read once
 * when the conduit is built, so changing them means turning the conduit off and running the
 * command again.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.Developer
{
    /// <summary>
    /// Draws the supplied meshes each frame with the G2 shader, which is displayed
    /// with PostDrawObjects so it composites over the normally drawn scene.
    /// </summary>
    internal class G2DrawTestConduit : DisplayConduit
    {
        /// <summary>
        /// Filled once by the constructor with nulls removed, so the bounding-box and draw loops
        /// never meet a null mesh.
        /// </summary>
        private readonly List<Mesh> _meshes;

        /// <summary>
        /// Passed to DrawMeshesG2 on every frame; the command sets all of these in its object
        /// initializer, so these defaults are overwritten there.
        /// </summary>
        public Color DiffuseColor = Color.Gold;
        public bool Wireframe;
        public int WeldedEdgeThickness = 1;
        public int UnweldedEdgeThickness = 1;
        public bool Striping;
        public double StripeWidth = 10;
        public double StripeContrast = 0.5;
        public bool Stippling;
        public double StipplingAmount;
        public double Desaturation;
        public bool ShadeFalseColor;

        public G2DrawTestConduit(IEnumerable<Mesh> meshes)
        {
            // ToList reads the sequence once, so items added to the caller's collection later are
            // not drawn.
            _meshes = meshes.Where(m => m != null).ToList();
        }

        protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
        {
            // Adding each mesh's box lets the view's clipping range include the meshes, so they
            // are not cut off; false asks for the quick box rather than a tight one.
            foreach (Mesh mesh in _meshes)
                e.IncludeBoundingBox(mesh.GetBoundingBox(false));
        }

        protected override void PostDrawObjects(DrawEventArgs e)
        {
            e.Display.DrawMeshesG2(
                _meshes,
                DiffuseColor,
                Wireframe,
                WeldedEdgeThickness,
                UnweldedEdgeThickness,
                Striping,
                StripeWidth,
                StripeContrast,
                Stippling,
                StipplingAmount,
                Desaturation,
                ShadeFalseColor);
        }
    }

    [CommandStyle(Rhino.Commands.Style.ScriptRunner)]
    public class TestQuasarenG2Draw : Command
    {
        /// <summary>
        /// Static, so the conduit outlives a single run and makes the command a toggle.
        /// </summary>
        private static G2DrawTestConduit _conduit;

        public override string EnglishName => "TestG2Draw";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Run the command a second time to disable the conduit again.
            if (_conduit != null)
            {
                // The conduit is disabled before the reference is dropped, because once the field
                // is null no later run could reach it to turn it off.
                _conduit.Enabled = false;
                _conduit = null;
                doc.Views.Redraw();
                RhinoApp.WriteLine("G2 draw conduit disabled.");
                return Result.Success;
            }

            // Defaults
            Color diffuseColor = Color.Gold;
            var wireframe = new OptionToggle(false, "Off", "On");
            var striping = new OptionToggle(false, "Off", "On");
            var stippling = new OptionToggle(false, "Off", "On");
            var shadeFalseColor = new OptionToggle(false, "Off", "On");
            // Weld thickness starts at 2 and is clamped to 1..50; unwelded starts at 4 with the
            // same range.
            var weldedThickness = new OptionInteger(2, 1, 50);
            var unweldedThickness = new OptionInteger(4, 1, 50);
            var stripeWidth = new OptionDouble(10, 1, 500);
            // Contrast is limited to 0..0.9, while stippling and desaturation allow 0..1.
            var stripeContrast = new OptionDouble(0.5, 0, 0.9);
            var stipplingAmount = new OptionDouble(0, 0, 1);
            var desaturation = new OptionDouble(0, 0, 1);

            var getMeshes = new GetObject();
            getMeshes.SetCommandPrompt("Select meshes to draw with the G2 shader");
            getMeshes.GeometryFilter = Rhino.DocObjects.ObjectType.Mesh;
            // Meshes that were already selected are accepted and stay selected after the prompt.
            getMeshes.EnableClearObjectsOnEntry(false);
            getMeshes.EnableUnselectObjectsOnExit(false);

            GetResult res;
            while (true)
            {
                // Options are rebuilt on each pass so diffuseIndex matches the indices of the
                // current option list.
                getMeshes.ClearCommandOptions();

                int diffuseIndex = getMeshes.AddOption("DiffuseColor");
                getMeshes.AddOptionToggle("Wireframe", ref wireframe);
                getMeshes.AddOptionInteger("WeldedThickness", ref weldedThickness);
                getMeshes.AddOptionInteger("UnweldedThickness", ref unweldedThickness);
                getMeshes.AddOptionToggle("Striping", ref striping);
                getMeshes.AddOptionDouble("StripeWidth", ref stripeWidth);
                getMeshes.AddOptionDouble("StripeContrast", ref stripeContrast);
                getMeshes.AddOptionToggle("Stippling", ref stippling);
                getMeshes.AddOptionDouble("StipplingAmount", ref stipplingAmount);
                getMeshes.AddOptionDouble("Desaturation", ref desaturation);
                getMeshes.AddOptionToggle("ShadeFalseColor", ref shadeFalseColor);

                // Asks for at least one object, with no upper limit.
                res = getMeshes.GetMultiple(1, 0);
                if (res == GetResult.Option)
                {
                    // The color has no typed option, so it is handled here; the other options
                    // update through their ref values, and the loop prompts again either way.
                    if (getMeshes.OptionIndex() == diffuseIndex)
                        Dialogs.ShowColorDialog(ref diffuseColor);
                    continue;
                }

                break;
            }

            // Escape, an empty entry or any other non-object result ends the command without
            // creating a conduit.
            if (res != GetResult.Object)
                return Result.Cancel;

            var meshes = new List<Mesh>();
            for (int i = 0; i < getMeshes.ObjectCount; i++)
            {
                // Mesh() may return null, and such objects are skipped.
                Mesh mesh = getMeshes.Object(i).Mesh();
                if (mesh == null)
                    continue;

                // Normals are computed from the vertex positions when the mesh
                // does not supply one per vertex.
                if (mesh.Normals.Count != mesh.Vertices.Count)
                    mesh.Normals.ComputeNormals();

                meshes.Add(mesh);
            }

            // Every selected object was skipped, so there is nothing to draw.
            if (meshes.Count == 0)
                return Result.Failure;

            _conduit = new G2DrawTestConduit(meshes)
            {
                DiffuseColor = diffuseColor,
                Wireframe = wireframe.CurrentValue,
                WeldedEdgeThickness = weldedThickness.CurrentValue,
                UnweldedEdgeThickness = unweldedThickness.CurrentValue,
                Striping = striping.CurrentValue,
                StripeWidth = stripeWidth.CurrentValue,
                StripeContrast = stripeContrast.CurrentValue,
                Stippling = stippling.CurrentValue,
                StipplingAmount = stipplingAmount.CurrentValue,
                Desaturation = desaturation.CurrentValue,
                ShadeFalseColor = shadeFalseColor.CurrentValue
            };
            // Enabled only after all fields are set, so the first frame already uses the chosen
            // options.
            _conduit.Enabled = true;

            doc.Views.Redraw();
            RhinoApp.WriteLine("G2 draw conduit enabled on {0} mesh(es). Run TestG2Draw again to disable.", meshes.Count);

            return Result.Success;
        }
    }
}
