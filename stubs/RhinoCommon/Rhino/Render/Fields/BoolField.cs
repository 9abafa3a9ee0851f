// Stand-in for a render content field holding a bool value.
namespace Rhino.Render.Fields
{
  public class BoolField : Field
  {
    internal BoolField(string name, string prompt, bool value) : base(name, prompt, value) { }
    public new bool Value { get { return FieldDictionary.TryConvert(base.Value, out bool v) ? v : default(bool); } set { base.Value = value; } }
  }
}
