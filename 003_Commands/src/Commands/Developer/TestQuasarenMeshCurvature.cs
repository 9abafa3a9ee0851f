/*
 * A hidden command asks for one mesh and computes its discrete Gaussian curvature. It succeeds
 * only when the result holds exactly one value per mesh vertex.
 */
namespace Commands.Commands.Developer
{
    using Rhino;
    using Rhino.Commands;
    using Rhino.DocObjects;
    using Rhino.Geometry;
    using Rhino.Input;

    [CommandStyle(Style.Hidden)]
    public class TestQuasarenMeshCurvature : Command
    {
        public override string EnglishName => "TestQuasarenMeshCurvature";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // The returned result is ignored; cancelling leaves objRef null, which is caught below.
            ObjRef objRef; var rc = RhinoGet.GetOneObject("Select a mesh", true, ObjectType.Mesh, out objRef);
            if(objRef == null) return Result.Failure;

            // Mesh() returns null when the reference does not resolve to a mesh, and that case
            // ends in Failure.
            Mesh mymesh = objRef.Mesh();
            if (mymesh == null)
            {
                return Result.Failure;
            }

            var vals = mymesh.DiscreteGaussianCurvatures();
            if( vals == null)
            {
                return Result.Failure;
            }
            // Only the counts are compared, and the curvature values themselves are neither
            // checked nor shown; for example, a mesh with 8 vertices must yield an array of length
            // 8.
            if (vals.Length == mymesh.Vertices.Count)
            {
                return Result.Success;
            }
            return Result.Failure;
        }
    }
}
