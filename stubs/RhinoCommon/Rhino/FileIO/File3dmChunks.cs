// Stand-in helper: the stand-in's own model-file format and its text dump. A file starts with 32 bytes
// ("3D Geometry File Format " and the version in 8 characters) and a comment chunk; then come chunks,
// each a type code (4 bytes), a length (8 bytes) and that many bytes of payload. A table chunk holds
// record chunks and ends with an end-of-table chunk; an object record holds its type, class (id and
// data), attributes and end chunks; the file ends with an end-of-file chunk.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace Rhino.FileIO
{
  internal static class File3dmChunks
  {
    internal const int Version = 8;
    const string StartText = "3D Geometry File Format ";
    internal const int HeaderSize = 12;

    static readonly Dictionary<uint, string> s_names = typeof(File3dmTypeCodes)
      .GetFields(System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public)
      .Where(f => f.IsLiteral && f.FieldType == typeof(uint))
      .ToDictionary(f => (uint)f.GetValue(null), f => f.Name);

    /// <summary>The constant name of a type code, or the code in hexadecimal.</summary>
    internal static string Name(uint tcode) { return s_names.TryGetValue(tcode, out var n) ? n : "0x" + tcode.ToString("X8"); }

    /// <summary>Tables, object records and class chunks hold chunks; every other chunk holds a value.</summary>
    internal static bool IsContainer(uint tcode)
    {
      return (tcode & 0xF0000000u) == 0x10000000u && tcode != File3dmTypeCodes.TCODE_ENDOFTABLE
        || tcode == File3dmTypeCodes.TCODE_OBJECT_RECORD || tcode == File3dmTypeCodes.TCODE_OPENNURBS_CLASS;
    }

    internal static void WriteStart(BinaryWriter w, string comment)
    {
      w.Write(Encoding.ASCII.GetBytes(StartText + Version.ToString().PadLeft(8)));
      WriteChunk(w, File3dmTypeCodes.TCODE_COMMENTBLOCK, c => c.Write(Encoding.UTF8.GetBytes(comment ?? string.Empty)));
    }

    /// <summary>Writes one chunk: its type code, the length of what the payload writer writes, and the payload.</summary>
    internal static void WriteChunk(BinaryWriter w, uint tcode, Action<BinaryWriter> payload)
    {
      using (var ms = new MemoryStream())
      {
        using (var c = new BinaryWriter(ms, Encoding.UTF8, true)) payload?.Invoke(c);
        w.Write(tcode);
        w.Write(ms.Length);
        w.Write(ms.ToArray());
      }
    }

    /// <summary>Writes a table chunk: its records, then the end-of-table chunk.</summary>
    internal static void WriteTable(BinaryWriter w, uint tcode, Action<BinaryWriter> records)
    {
      WriteChunk(w, tcode, c => { records?.Invoke(c); WriteChunk(c, File3dmTypeCodes.TCODE_ENDOFTABLE, null); });
    }

    internal static bool ReadStart(BinaryReader r, out int version, out string comment)
    {
      version = 0; comment = null;
      var s = r.BaseStream;
      if (s.Length - s.Position < 32 + HeaderSize) return false;
      var start = Encoding.ASCII.GetString(r.ReadBytes(32));
      if (!start.StartsWith(StartText, StringComparison.Ordinal) || !int.TryParse(start.Substring(StartText.Length).Trim(), out version)) return false;
      if (!ReadHeader(r, out uint tcode, out long length) || tcode != File3dmTypeCodes.TCODE_COMMENTBLOCK) return false;
      comment = Encoding.UTF8.GetString(r.ReadBytes((int)length));
      return true;
    }

    /// <summary>Reads a chunk header; false when fewer bytes are left than the header and its payload.</summary>
    internal static bool ReadHeader(BinaryReader r, out uint tcode, out long length)
    {
      tcode = 0; length = 0;
      var s = r.BaseStream;
      if (s.Length - s.Position < HeaderSize) return false;
      tcode = r.ReadUInt32();
      length = r.ReadInt64();
      return length >= 0 && length <= s.Length - s.Position;
    }

    /// <summary>Prints the chunk at the reader's place (and, for tables and records, the chunks inside it) and leaves the
    /// reader after it; the chunk's type code, or 0 when the bytes there are no chunk.</summary>
    internal static uint Dump(BinaryReader r, TextLog log)
    {
      long start = r.BaseStream.Position;
      if (!ReadHeader(r, out uint tcode, out long length)) { r.BaseStream.Position = start; return 0; }
      long end = r.BaseStream.Position + length;
      log.Print("{0}: length = {1} bytes\n", Name(tcode), length);
      log.PushIndent();
      try
      {
        if (IsContainer(tcode))
        {
          while (r.BaseStream.Position < end)
            if (Dump(r, log) == 0) break;
        }
        else
        {
          var payload = r.ReadBytes((int)length);
          using (var v = new BinaryReader(new MemoryStream(payload), Encoding.UTF8))
            DumpValue(tcode, v, log);
        }
      }
      catch (EndOfStreamException) { }
      finally { log.PopIndent(); }
      r.BaseStream.Position = end;
      return tcode;
    }

    static void DumpValue(uint tcode, BinaryReader v, TextLog log)
    {
      switch (tcode)
      {
        case File3dmTypeCodes.TCODE_PROPERTIES_APPLICATION:
          log.Print("Application name = {0}\n", v.ReadString());
          log.Print("Application URL = {0}\n", v.ReadString());
          log.Print("Application details = {0}\n", v.ReadString());
          break;
        case File3dmTypeCodes.TCODE_PROPERTIES_NOTES:
          log.Print("Notes = {0}\n", v.ReadString());
          break;
        case File3dmTypeCodes.TCODE_PROPERTIES_REVISIONHISTORY:
          log.Print("Created by = {0}\n", v.ReadString());
          log.Print("Last edited by = {0}\n", v.ReadString());
          log.Print("Revision = {0}\n", v.ReadInt32());
          break;
        case File3dmTypeCodes.TCODE_SETTINGS_UNITSANDTOLS:
          log.Print("Unit system = {0}\n", (UnitSystem)v.ReadInt32());
          log.Print("Absolute tolerance = {0}\n", v.ReadDouble());
          log.Print("Angle tolerance = {0} radians\n", v.ReadDouble());
          break;
        case File3dmTypeCodes.TCODE_SETTINGS_PLUGINLIST:
          for (int i = 0, n = v.ReadInt32(); i < n; i++)
            log.Print("Plug-in {0} = {1}\n", new Guid(v.ReadBytes(16)), v.ReadString());
          break;
        case File3dmTypeCodes.TCODE_LAYER_RECORD:
          log.Print("layer index: {0}\n", v.ReadInt32());
          log.Print("Layer id = {0}\n", new Guid(v.ReadBytes(16)));
          v.ReadBytes(16);
          log.Print("Layer name = {0}\n", v.ReadString());
          break;
        case File3dmTypeCodes.TCODE_OPENNURBS_CLASS_UUID:
          {
            var id = new Guid(v.ReadBytes(16));
            log.Print("OpenNURBS class id = {0} ({1})\n", id, v.ReadString());
          }
          break;
        case File3dmTypeCodes.TCODE_OBJECT_RECORD_TYPE:
          log.Print("Object type = {0}\n", (DocObjects.ObjectType)v.ReadUInt32());
          break;
        case File3dmTypeCodes.TCODE_OBJECT_RECORD_ATTRIBUTES:
          log.Print("Rhino object uuid: {0}\n", new Guid(v.ReadBytes(16)));
          log.Print("layer index: {0}\n", v.ReadInt32());
          v.ReadInt32();
          log.Print("Object name = {0}\n", v.ReadString());
          break;
        case File3dmTypeCodes.TCODE_VIEW_RECORD:
          v.ReadBytes(16);
          log.Print("Page view = {0} ({1} x {2})\n", v.ReadString(), v.ReadDouble(), v.ReadDouble());
          break;
      }
    }

    /// <summary>A class id for the class name, the same for every file.</summary>
    internal static Guid ClassId(string className)
    {
      using (var md5 = System.Security.Cryptography.MD5.Create())
        return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(className)));
    }
  }
}
