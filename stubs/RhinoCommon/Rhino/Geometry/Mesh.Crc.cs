// Stand-in for the host mesh's data CRC: a CRC-32 of its vertices, faces, normals, colours and texture coordinates.
namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>A CRC-32 of the mesh's data, continuing from currentRemainder; equal meshes give equal values.</summary>
    public uint DataCRC(uint currentRemainder)
    {
      uint crc = currentRemainder;
      foreach (var v in m_vertices) { crc = RhinoMath.CRC32(crc, v.X); crc = RhinoMath.CRC32(crc, v.Y); crc = RhinoMath.CRC32(crc, v.Z); }
      foreach (var f in m_faces) { crc = RhinoMath.CRC32(crc, f.A); crc = RhinoMath.CRC32(crc, f.B); crc = RhinoMath.CRC32(crc, f.C); crc = RhinoMath.CRC32(crc, f.D); }
      foreach (var n in m_normals) { crc = RhinoMath.CRC32(crc, (double)n.X); crc = RhinoMath.CRC32(crc, (double)n.Y); crc = RhinoMath.CRC32(crc, (double)n.Z); }
      foreach (var c in m_colors) crc = RhinoMath.CRC32(crc, c.ToArgb());
      foreach (var t in m_tcs) { crc = RhinoMath.CRC32(crc, (double)t.X); crc = RhinoMath.CRC32(crc, (double)t.Y); }
      return crc;
    }
  }
}
