/*
 * Has the user pick one object and prints the CRC, mapping and origin of the first decal in its
 * attributes, returning Nothing when the object has no decals.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestDecalOwnership : Command
  {
    public override string EnglishName => nameof(TestDecalOwnership);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var gobj = new GetObject();
      if (gobj.Get() != GetResult.Object)
        return Result.Failure;

      // Only the first element is read. MoveNext must succeed before Current is used.
      var enumerator = gobj.Object(0).Object().Attributes.Decals.GetEnumerator();
      if (!enumerator.MoveNext())
        return Result.Nothing;

      // All three variables take the same Current value, so each line below reports on the same
      // first decal.
      var obj_decal = enumerator.Current;
      var doc_decal = enumerator.Current;
      var val_decal = enumerator.Current;

      RhinoApp.WriteLine("CRC:        {0}", doc_decal.CRC);
      RhinoApp.WriteLine("Mapping:    {0}", obj_decal.Mapping);
      RhinoApp.WriteLine("Origin:     {0}", val_decal.Origin);

      return Result.Success;
    }
  }
}
