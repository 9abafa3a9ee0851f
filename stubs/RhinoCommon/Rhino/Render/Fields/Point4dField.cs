// Stand-in for a render content field holding a Point4d value.
namespace Rhino.Render.Fields
{
  public class Point4dField : Field
  {
    internal Point4dField(string name, string prompt, Rhino.Geometry.Point4d value) : base(name, prompt, value) { }
    public new Rhino.Geometry.Point4d Value { get { return FieldDictionary.TryConvert(base.Value, out Rhino.Geometry.Point4d v) ? v : default(Rhino.Geometry.Point4d); } set { base.Value = value; } }
  }
}
