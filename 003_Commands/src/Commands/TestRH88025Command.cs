/*
 * Offsets a picked Brep two ways and adds both results to the document. The first face is offset
 * by -1.0 with a tolerance of 0.01 and added as a red surface. The Brep is then meshed with the
 * fast render mesh settings, and the first resulting mesh is offset by -1.0 without solidifying
 * and added as a green mesh. One ObjectAttributes instance serves both additions, with only its
 * colour changed in between.
 */
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using System;
using System.Drawing;

namespace Commands.Commands
{
    [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
    public class TestRH88025Command : Command
    {
        public override string EnglishName => "TestRH88025";

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {
            GetObject go = new GetObject { GeometryFilter = Rhino.DocObjects.ObjectType.Brep };
            go.Get();
            // Cancel or any other non-success outcome of the pick is returned unchanged.
            if (go.CommandResult() != Result.Success)
                return go.CommandResult();
            Brep brep = go.Object(0).Brep();
            if (null == brep)
                return Result.Failure;

            // Only face 0 is offset, so other faces of a multi-face Brep are ignored.
            Surface surface = brep.Faces[0].Offset(-1.0, 0.01);
            if (null == surface)
                return Result.Failure;

            ObjectAttributes attrs = new ObjectAttributes();
            attrs.ColorSource = ObjectColorSource.ColorFromObject;
            attrs.ObjectColor = Color.Red;

            doc.Objects.AddSurface(surface, attrs);

            // A Failure after this point still leaves the red offset surface in the document,
            // since it was added before meshing.
            Mesh[] meshes = Mesh.CreateFromBrep(brep, Rhino.Geometry.MeshingParameters.FastRenderMesh);
            if (0 == meshes.Length)
                return Result.Failure;

            Mesh mesh = meshes[0].Offset(-1.0, false);
            if (null == mesh)
                return Result.Failure;

            // Reusing attrs keeps ColorFromObject as the colour source, so only the colour needs
            // changing.
            attrs.ObjectColor = Color.Green;
            doc.Objects.AddMesh(mesh, attrs);

            return Result.Success;
        }
    }
}
