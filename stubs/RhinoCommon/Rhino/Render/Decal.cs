// Stand-in for a host decal: a texture projected onto an object, kept with the object's attributes.
using System;
using System.Text;
using Rhino.Geometry;

namespace Rhino.Render
{
  public class Decal
  {
    Decal() { }

    /// <summary>A decal of the given texture and projection; null without a texture.</summary>
    public static Decal Create(DecalCreateParams createParams)
    {
      if (createParams == null || createParams.TextureInstanceId == Guid.Empty) return null;
      return new Decal
      {
        TextureInstanceId = createParams.TextureInstanceId,
        Mapping = createParams.DecalMapping,
        Origin = createParams.Origin,
        VectorUp = createParams.VectorUp,
        VectorAcross = createParams.VectorAcross,
        Transparency = createParams.Transparency,
      };
    }

    internal Decal Duplicate() { return (Decal)MemberwiseClone(); }

    public Guid TextureInstanceId { get; set; }
    public DecalMapping Mapping { get; set; }
    public Point3d Origin { get; set; }
    public Vector3d VectorUp { get; set; }
    public Vector3d VectorAcross { get; set; }
    public double Transparency { get; set; }

    /// <summary>A CRC-32 of what the decal holds, so two decals that look alike give one value.</summary>
    public uint CRC
    {
      get
      {
        var text = string.Join("|", TextureInstanceId, (int)Mapping, Origin, VectorUp, VectorAcross, Transparency.ToString("R"));
        uint crc = 0xFFFFFFFF;
        foreach (var b in Encoding.UTF8.GetBytes(text))
        {
          crc ^= b;
          for (int k = 0; k < 8; k++) crc = (crc & 1) != 0 ? (crc >> 1) ^ 0xEDB88320u : crc >> 1;
        }
        return ~crc;
      }
    }
  }
}
