// Stand-in for a render content field holding a float value.
namespace Rhino.Render.Fields
{
  public class FloatField : Field
  {
    internal FloatField(string name, string prompt, float value) : base(name, prompt, value) { }
    public new float Value { get { return FieldDictionary.TryConvert(base.Value, out float v) ? v : default(float); } set { base.Value = value; } }
  }
}
