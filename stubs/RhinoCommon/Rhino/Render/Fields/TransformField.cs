// Stand-in for a render content field holding a Transform value.
namespace Rhino.Render.Fields
{
  public class TransformField : Field
  {
    internal TransformField(string name, string prompt, Rhino.Geometry.Transform value) : base(name, prompt, value) { }
    public new Rhino.Geometry.Transform Value { get { return FieldDictionary.TryConvert(base.Value, out Rhino.Geometry.Transform v) ? v : default(Rhino.Geometry.Transform); } set { base.Value = value; } }
  }
}
