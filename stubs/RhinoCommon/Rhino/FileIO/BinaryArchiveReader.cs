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

    // The chunks of a model file (see File3dmChunks): the ends of the chunks begun and not yet ended.
    readonly System.Collections.Generic.Stack<long> m_chunk_ends = new System.Collections.Generic.Stack<long>();
    public ulong CurrentPosition => (ulong)m_reader.BaseStream.Position;
    public bool SeekFromStart(ulong bytesFromStart)
    {
      if (bytesFromStart > (ulong)m_reader.BaseStream.Length) return false;
      m_reader.BaseStream.Position = (long)bytesFromStart;
      m_chunk_ends.Clear();
      return true;
    }
    /// <summary>True at the end of the chunk begun last, or of the file outside any chunk.</summary>
    public bool AtEnd() { return m_reader.BaseStream.Position >= (m_chunk_ends.Count > 0 ? m_chunk_ends.Peek() : m_reader.BaseStream.Length); }
    /// <summary>Reads the start of a model file: its version and comment.</summary>
    public bool Read3dmStartSection(out int version, out string comment) { m_chunk_ends.Clear(); return File3dmChunks.ReadStart(m_reader, out version, out comment); }
    /// <summary>Reads a chunk's type code and length and enters it.</summary>
    public bool BeginRead3dmChunk(out uint typeCode, out long value)
    {
      long start = m_reader.BaseStream.Position;
      if (!File3dmChunks.ReadHeader(m_reader, out typeCode, out value)) { m_reader.BaseStream.Position = start; return false; }
      m_chunk_ends.Push(m_reader.BaseStream.Position + value);
      return true;
    }
    /// <summary>Leaves the chunk begun last: the reader goes to its end.</summary>
    public bool EndRead3dmChunk(bool suppressPartiallyReadChunkWarning)
    {
      if (m_chunk_ends.Count == 0) return false;
      m_reader.BaseStream.Position = m_chunk_ends.Pop();
      return true;
    }
    /// <summary>Prints the chunk at the reader's place with the chunks inside it, and goes past it; its type code, or 0
    /// when there is no chunk there.</summary>
    public int Dump3dmChunk(TextLog log, int recursionDepth) { return (int)File3dmChunks.Dump(m_reader, log); }
  }
}
