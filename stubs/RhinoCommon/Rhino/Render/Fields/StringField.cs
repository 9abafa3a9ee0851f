// Stand-in for a render content field holding a string value.
namespace Rhino.Render.Fields
{
  public class StringField : Field
  {
    internal StringField(string name, string prompt, string value) : base(name, prompt, value) { }
    public new string Value { get { return FieldDictionary.TryConvert(base.Value, out string v) ? v : default(string); } set { base.Value = value; } }
  }
}
