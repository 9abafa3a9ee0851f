// Stand-in for a render content field holding a Vector2d value.
namespace Rhino.Render.Fields
{
  public class Vector2dField : Field
  {
    internal Vector2dField(string name, string prompt, Rhino.Geometry.Vector2d value) : base(name, prompt, value) { }
    public new Rhino.Geometry.Vector2d Value { get { return FieldDictionary.TryConvert(base.Value, out Rhino.Geometry.Vector2d v) ? v : default(Rhino.Geometry.Vector2d); } set { base.Value = value; } }
  }
}
