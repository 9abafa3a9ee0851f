using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Display
{
  /// <summary>
  /// The image of an item for light and for dark appearance. A set without a dark image uses
  /// the light one for both.
  /// </summary>
  public class ImageSet : ISerializable
  {
    public static ImageSet Empty { get; } = new ImageSet();

    [DataConstructor]
    protected ImageSet() { }

    public ImageSet(Image image) : this(image, image) { }

    public ImageSet(Image light, Image dark)
    {
      Light = light;
      Dark = dark ?? light;
    }

    public Image Light { get; private set; }
    public Image Dark { get; private set; }
    public bool HasImage => Light is not null || Dark is not null;

    public Image Get(Appearance appearance) => appearance == Appearance.Dark ? Dark : Light;

    public void Read(IReader reader)
    {
      if (reader.TryRead("light", out Image light))
        Light = light;
      Dark = reader.TryRead("dark", out Image dark) ? dark : Light;
    }

    public void Write(IWriter writer)
    {
      if (Light is not null)
        writer.Write("light", Light);
      if (Dark is not null && !ReferenceEquals(Dark, Light))
        writer.Write("dark", Dark);
    }
  }
}
