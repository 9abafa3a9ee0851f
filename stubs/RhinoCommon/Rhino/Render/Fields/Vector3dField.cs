// Stand-in for a render content field holding a Vector3d value.
namespace Rhino.Render.Fields
{
  public class Vector3dField : Field
  {
    internal Vector3dField(string name, string prompt, Rhino.Geometry.Vector3d value) : base(name, prompt, value) { }
    public new Rhino.Geometry.Vector3d Value { get { return FieldDictionary.TryConvert(base.Value, out Rhino.Geometry.Vector3d v) ? v : default(Rhino.Geometry.Vector3d); } set { base.Value = value; } }
  }
}
