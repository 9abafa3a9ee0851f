/*
 * Has the user pick an object, creates a wood texture and a stucco texture in the document, and
 * moves each decal on the object one unit along X.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;
using System.IO;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestDecalsDotNet : Command
  {
    public override string EnglishName => nameof(TestDecalsDotNet);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var get_object = new GetObject();
      if (get_object.Get() != GetResult.Object)
        return Result.Failure;

      // The created contents are not kept here. The calls only add the two textures to the
      // document.
      RenderContent.Create(doc,ContentUuids.WoodTextureType);
      RenderContent.Create(doc,ContentUuids.StuccoTextureType);
      var rh_obj = get_object.Object(0).Object();
      var att = rh_obj.Attributes.Duplicate();
      // Decals are read from a duplicate of the attributes, so the duplicate is what gets assigned
      // back.
      foreach (var decal in att.Decals)
      {
        var orig = decal.Origin;
        // Only X changes. For example, an origin of (2, 5, 0) becomes (3, 5, 0).
        decal.Origin = new Point3d(orig.X + 1, orig.Y, orig.Z);
        // The attributes are assigned and committed inside the loop, so there is one commit per
        // decal.
        rh_obj.Attributes = att;
        rh_obj.CommitChanges();
      }

      return Result.Success;
    }
    /// <summary>
    /// Multiplies by π/180, so 180 gives π and 90 gives π/2.
    /// </summary>
    static double DegreesToRadians(double deg)
    {
      return deg * System.Math.PI / 180.0;
    }
  }
}
