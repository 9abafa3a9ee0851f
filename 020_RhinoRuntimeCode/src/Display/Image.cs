using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Display
{
  /// <summary>
  /// An icon or picture: a bitmap or an SVG document.
  /// </summary>
  [DataSerializer(typeof(ImageSerializer))]
  public abstract class Image : ISerializable
  {
    public abstract void Read(IReader reader);
    public abstract void Write(IWriter writer);
  }
}
