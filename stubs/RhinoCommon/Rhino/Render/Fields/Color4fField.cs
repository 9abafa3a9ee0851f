// Stand-in for a render content field holding a Color4f value.
namespace Rhino.Render.Fields
{
  public class Color4fField : Field
  {
    internal Color4fField(string name, string prompt, Rhino.Display.Color4f value) : base(name, prompt, value) { }
    public new Rhino.Display.Color4f Value { get { return FieldDictionary.TryConvert(base.Value, out Rhino.Display.Color4f v) ? v : default(Rhino.Display.Color4f); } set { base.Value = value; } }
  }
}
