// Stand-in for a render content field holding a byte[] value.
namespace Rhino.Render.Fields
{
  public class ByteArrayField : Field
  {
    internal ByteArrayField(string name, string prompt, byte[] value) : base(name, prompt, value) { }
    public new byte[] Value { get { return FieldDictionary.TryConvert(base.Value, out byte[] v) ? v : default(byte[]); } set { base.Value = value; } }
  }
}
