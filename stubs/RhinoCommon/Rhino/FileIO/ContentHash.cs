// Stand-in for the host's file content hash: byte count and SHA-1 of a file's contents.
using System;
using System.IO;

namespace Rhino.FileIO
{
  /// <summary>
  /// Null for a missing file, else byte count and SHA-1, which IsSameContent compares.
  /// </summary>
  public sealed class ContentHash
  {
    ContentHash() { }
    public ulong ByteCount { get; private set; }
    public byte[] Sha1ContentHash { get; private set; }
    public DateTime HashTime { get; private set; }
    public static ContentHash CreateFromFile(string path)
    {
      if (!File.Exists(path)) return null;
      var bytes = File.ReadAllBytes(path);
      using (var sha = System.Security.Cryptography.SHA1.Create())
        return new ContentHash { ByteCount = (ulong)bytes.Length, Sha1ContentHash = sha.ComputeHash(bytes), HashTime = DateTime.UtcNow };
    }
    public bool IsSameContent(ContentHash other)
    {
      if (other == null || other.ByteCount != ByteCount) return false;
      for (int i = 0; i < Sha1ContentHash.Length; i++) if (Sha1ContentHash[i] != other.Sha1ContentHash[i]) return false;
      return true;
    }
  }
}
