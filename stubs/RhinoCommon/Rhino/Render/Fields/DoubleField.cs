// Stand-in for a render content field holding a double value.
namespace Rhino.Render.Fields
{
  public class DoubleField : Field
  {
    internal DoubleField(string name, string prompt, double value) : base(name, prompt, value) { }
    public new double Value { get { return FieldDictionary.TryConvert(base.Value, out double v) ? v : default(double); } set { base.Value = value; } }
  }
}
