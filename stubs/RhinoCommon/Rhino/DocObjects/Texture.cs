// Stand-in for a material's texture: a file, its kind and its mapping channel.
using System;

namespace Rhino.DocObjects
{
  public class Texture : Runtime.CommonObject
  {
    public Texture() { }
    public Guid Id { get; } = Guid.NewGuid();
    public string FileName { get; set; } = string.Empty;
    public TextureType TextureType { get; set; } = TextureType.Bitmap;
    public bool Enabled { get; set; } = true;
    public int MappingChannelId { get; set; } = 1;
    public double BlendConstantA { get; set; } = 1.0;
    public Geometry.Transform UvwTransform { get; set; } = Geometry.Transform.Identity;
    public Texture Duplicate() { return (Texture)MemberwiseClone(); }
  }
}
