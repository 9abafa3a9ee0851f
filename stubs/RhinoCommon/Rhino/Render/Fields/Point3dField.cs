// Stand-in for a render content field holding a Point3d value.
namespace Rhino.Render.Fields
{
  public class Point3dField : Field
  {
    internal Point3dField(string name, string prompt, Rhino.Geometry.Point3d value) : base(name, prompt, value) { }
    public new Rhino.Geometry.Point3d Value { get { return FieldDictionary.TryConvert(base.Value, out Rhino.Geometry.Point3d v) ? v : default(Rhino.Geometry.Point3d); } set { base.Value = value; } }
  }
}
