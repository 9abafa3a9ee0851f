// Stand-in for the CAD host's native interop: the text-only audit of a model file (every chunk of the
// stand-in's model-file format, dumped in file order).
using System;

internal static partial class UnsafeNativeMethods
{
  /// <summary>Writes the audit log of the model file into the string holder: its version and comment, then each chunk with
  /// its length and the chunks inside it, and a tally; false when the file is no model file.</summary>
  internal static bool RhCmn_Audit3dmFileLegacyLog(string path, bool listUserDataIds, IntPtr pOnWString)
  {
    if (string.IsNullOrEmpty(path) || !System.IO.File.Exists(path)) return false;
    using (var log = new Rhino.FileIO.TextLog())
    using (var stream = System.IO.File.OpenRead(path))
    using (var reader = new System.IO.BinaryReader(stream, System.Text.Encoding.UTF8))
    {
      log.Print("Audit of {0} ({1} bytes)\n", System.IO.Path.GetFileName(path), stream.Length);
      if (!Rhino.FileIO.File3dmChunks.ReadStart(reader, out int version, out string comment))
      {
        log.Print("Not a model file: no start section.\n");
        Rhino.Runtime.InteropWrappers.StringWrapper.SetStringOnPointer(pOnWString, log.ToString());
        return false;
      }
      log.Print("Archive version = {0}\n", version);
      log.Print("Comment = {0}\n", comment);
      int count = 0;
      bool ended = false;
      while (stream.Position < stream.Length)
      {
        uint tcode = Rhino.FileIO.File3dmChunks.Dump(reader, log);
        if (tcode == 0) { log.Print("Damaged chunk at offset {0}.\n", stream.Position); break; }
        count++;
        if (tcode == Rhino.FileIO.File3dmTypeCodes.TCODE_ENDOFFILE) { ended = true; break; }
      }
      log.Print("Table tally: {0} chunks{1}\n", count, ended ? string.Empty : ", no end-of-file chunk");
      Rhino.Runtime.InteropWrappers.StringWrapper.SetStringOnPointer(pOnWString, log.ToString());
      return ended;
    }
  }
}
