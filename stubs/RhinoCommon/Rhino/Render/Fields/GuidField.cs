// Stand-in for a render content field holding a Guid value.
namespace Rhino.Render.Fields
{
  public class GuidField : Field
  {
    internal GuidField(string name, string prompt, System.Guid value) : base(name, prompt, value) { }
    public new System.Guid Value { get { return FieldDictionary.TryConvert(base.Value, out System.Guid v) ? v : default(System.Guid); } set { base.Value = value; } }
  }
}
