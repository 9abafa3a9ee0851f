/*
 * Hidden command that asks for one object, creates a wood texture content, builds a planar decal
 * that uses it, and adds the decal to the object's attributes.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;

namespace Commands.Commands.Developer;

[CommandStyle(Style.Hidden)]
public class TestDecals : Command
{
    public override string EnglishName => "TestDecals";

    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, RunMode mode)
    {
        GetObject go = new GetObject();
        GetResult get_rc = go.Get();
        // Cancelling or any non-object result fails before any texture is made.
        if (get_rc != GetResult.Object) return Rhino.Commands.Result.Failure;

        RenderContent tx = RenderContent.Create(doc, ContentUuids.WoodTextureType);

        RhinoObject obj = go.Object(0).Object();
        // The decal goes onto a duplicate that is assigned back and committed below.
        ObjectAttributes att = obj.Attributes.Duplicate();

        DecalCreateParams param = new DecalCreateParams
        {
            TextureInstanceId = tx.Id,
            DecalMapping = DecalMapping.Planar,
            VectorAcross = new Vector3d(10, 0, 0),
            VectorUp = new Vector3d(0, 10, 0)
        };
        Decal decal = Decal.Create(param);

        att.Decals.Add(decal);

        obj.Attributes = att;
        obj.CommitChanges();
        return Rhino.Commands.Result.Success;
    }
}
