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
    /// <summary>How the texture is projected onto objects.</summary>
    public TextureProjectionModes ProjectionMode { get; set; } = TextureProjectionModes.MappingChannel;
    /// <summary>True when projected in world coordinates (planar).</summary>
    public bool WcsProjected => ProjectionMode == TextureProjectionModes.WCS;
    /// <summary>True when projected in world coordinates, box-style.</summary>
    public bool WcsBoxProjected => ProjectionMode == TextureProjectionModes.WCSBox;
    /// <summary>The texture's file as a reference; setting it sets the file name.</summary>
    public FileIO.FileReference FileReference
    {
      get { return FileIO.FileReference.CreateFromFullPath(FileName); }
      set { FileName = value?.FullPath ?? string.Empty; }
    }
    public Texture Duplicate() { return (Texture)MemberwiseClone(); }
  }
}
