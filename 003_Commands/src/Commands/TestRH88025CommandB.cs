/*
 * Offsets a single picked mesh by -1.0 without solidifying and adds the result to the document in
 * green. The command returns the pick's own result when selection does not succeed, and Failure
 * when the object yields no mesh or the offset returns null.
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
    public class TestRH88025CommandB : Command
    {
        public override string EnglishName => "TestRH88025B";

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {
            GetObject go = new GetObject { GeometryFilter = Rhino.DocObjects.ObjectType.Mesh };
            go.Get();
            if (go.CommandResult() != Result.Success)
                return go.CommandResult();

            Mesh mesh = go.Object(0).Mesh();
            if (null == mesh)
                return Result.Failure;

            Mesh result = mesh.Offset(-1.0, false);
            if (null == result)
                return Result.Failure;

            // ColorFromObject must be set, or the ObjectColor below would not be the colour the
            // object uses.
            ObjectAttributes attrs = new ObjectAttributes();
            attrs.ColorSource = ObjectColorSource.ColorFromObject;
            attrs.ObjectColor = Color.Green;
            doc.Objects.AddMesh(result, attrs);

            return Result.Success;
        }
    }
}
