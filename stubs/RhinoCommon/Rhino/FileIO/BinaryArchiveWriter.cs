// Stand-in for the host's 3dm archive writer of plug-in document data: a memory stream of chunks.
using System.IO;

namespace Rhino.FileIO
{
  public class BinaryArchiveWriter
  {
    readonly BinaryWriter m_writer;
    public BinaryArchiveWriter(Stream stream) { m_writer = new BinaryWriter(stream); }
    /// <summary>
    /// Writes the two numbers as separate ints and always returns true; RhinoCommon returns false
    /// when the write fails.
    /// </summary>
    public bool Write3dmChunkVersion(int major, int minor) { m_writer.Write(major); m_writer.Write(minor); return true; }
    public void WriteByteArray(System.Collections.Generic.IEnumerable<byte> value)
    {
      var bytes = new System.Collections.Generic.List<byte>(value).ToArray();
      m_writer.Write(bytes.Length); m_writer.Write(bytes);
    }
    public void WriteInt(int value) { m_writer.Write(value); }
    public void WriteTransform(Geometry.Transform value) { for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) m_writer.Write(value[r, c]); }
    public void WriteDouble(double value) { m_writer.Write(value); }
    public void WriteBool(bool value) { m_writer.Write(value); }
    public void WriteString(string value) { m_writer.Write(value ?? string.Empty); }
    public void WriteGuid(System.Guid value) { m_writer.Write(value.ToByteArray()); }
    /// <summary>A count, then each id.</summary>
    public void WriteGuidArray(System.Collections.Generic.IEnumerable<System.Guid> value)
    {
      var ids = new System.Collections.Generic.List<System.Guid>(value ?? new System.Guid[0]);
      m_writer.Write(ids.Count);
      foreach (var id in ids) WriteGuid(id);
    }
    /// <summary>A count, then each value.</summary>
    public void WriteIntArray(System.Collections.Generic.IEnumerable<int> value)
    {
      var values = new System.Collections.Generic.List<int>(value ?? new int[0]);
      m_writer.Write(values.Count);
      foreach (var v in values) m_writer.Write(v);
    }
    /// <summary>The object's id, then its component's kind and index.</summary>
    public void WriteObjRef(DocObjects.ObjRef objref)
    {
      WriteGuid(objref?.ObjectId ?? System.Guid.Empty);
      var ci = objref?.GeometryComponentIndex ?? Geometry.ComponentIndex.Unset;
      m_writer.Write((int)ci.ComponentIndexType);
      m_writer.Write(ci.Index);
    }
    public void WriteObjRefArray(System.Collections.Generic.IEnumerable<DocObjects.ObjRef> objrefs)
    {
      var refs = new System.Collections.Generic.List<DocObjects.ObjRef>(objrefs ?? new DocObjects.ObjRef[0]);
      m_writer.Write(refs.Count);
      foreach (var r in refs) WriteObjRef(r);
    }
    /// <summary>
    /// Always false in this stub, which reports no failed write; RhinoCommon reports whether an
    /// earlier write failed.
    /// </summary>
    public bool WriteErrorOccured => false;
  }
}
