// Stand-in for a render content field holding a DateTime value.
namespace Rhino.Render.Fields
{
  public class DateTimeField : Field
  {
    internal DateTimeField(string name, string prompt, System.DateTime value) : base(name, prompt, value) { }
    public new System.DateTime Value { get { return FieldDictionary.TryConvert(base.Value, out System.DateTime v) ? v : default(System.DateTime); } set { base.Value = value; } }
  }
}
