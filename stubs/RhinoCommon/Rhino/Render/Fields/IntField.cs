// Stand-in for a render content field holding a int value.
namespace Rhino.Render.Fields
{
  public class IntField : Field
  {
    internal IntField(string name, string prompt, int value) : base(name, prompt, value) { }
    public new int Value { get { return FieldDictionary.TryConvert(base.Value, out int v) ? v : default(int); } set { base.Value = value; } }
  }
}
