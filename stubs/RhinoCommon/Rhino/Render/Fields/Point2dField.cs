// Stand-in for a render content field holding a Point2d value.
namespace Rhino.Render.Fields
{
  public class Point2dField : Field
  {
    internal Point2dField(string name, string prompt, Rhino.Geometry.Point2d value) : base(name, prompt, value) { }
    public new Rhino.Geometry.Point2d Value { get { return FieldDictionary.TryConvert(base.Value, out Rhino.Geometry.Point2d v) ? v : default(Rhino.Geometry.Point2d); } set { base.Value = value; } }
  }
}
