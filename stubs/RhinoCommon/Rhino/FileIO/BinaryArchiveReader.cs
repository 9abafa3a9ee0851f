// Stand-in for the host's 3dm archive reader of plug-in document data.
using System.IO;

namespace Rhino.FileIO
{
  public class BinaryArchiveReader
  {
    readonly BinaryReader m_reader;
    public BinaryArchiveReader(Stream stream) { m_reader = new BinaryReader(stream); }
    public bool Read3dmChunkVersion(out int major, out int minor) { major = m_reader.ReadInt32(); minor = m_reader.ReadInt32(); return true; }
    public byte[] ReadByteArray() { int n = m_reader.ReadInt32(); return m_reader.ReadBytes(n); }
    public int ReadInt() { return m_reader.ReadInt32(); }
    public Geometry.Transform ReadTransform() { var t = new Geometry.Transform(); for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) t[r, c] = m_reader.ReadDouble(); return t; }
    public double ReadDouble() { return m_reader.ReadDouble(); }
    public bool ReadBool() { return m_reader.ReadBoolean(); }
    public string ReadString() { return m_reader.ReadString(); }
    public System.Guid ReadGuid() { return new System.Guid(m_reader.ReadBytes(16)); }
    public System.Guid[] ReadGuidArray()
    {
      var ids = new System.Guid[m_reader.ReadInt32()];
      for (int i = 0; i < ids.Length; i++) ids[i] = ReadGuid();
      return ids;
    }
    public int[] ReadIntArray()
    {
      var values = new int[m_reader.ReadInt32()];
      for (int i = 0; i < values.Length; i++) values[i] = m_reader.ReadInt32();
      return values;
    }
    /// <summary>A reference to the object of the id in the active document, at the stored component.</summary>
    public DocObjects.ObjRef ReadObjRef()
    {
      var id = ReadGuid();
      var type = (Geometry.ComponentIndexType)m_reader.ReadInt32();
      int index = m_reader.ReadInt32();
      return new DocObjects.ObjRef(RhinoDoc.ActiveDoc, id, new Geometry.ComponentIndex(type, index));
    }
    public DocObjects.ObjRef[] ReadObjRefArray()
    {
      var refs = new DocObjects.ObjRef[m_reader.ReadInt32()];
      for (int i = 0; i < refs.Length; i++) refs[i] = ReadObjRef();
      return refs;
    }
    public bool ReadErrorOccured => false;
  }
}
