// Stand-in for the host's reference to a file by full and relative path.
using System;
using System.IO;

namespace Rhino.FileIO
{
  public sealed class FileReference : IDisposable
  {
    public FileReference(string fullPath, string relativePath, ContentHash hash, FileReferenceStatus status)
    {
      FullPath = fullPath; RelativePath = relativePath; ContentHash = hash; FullPathStatus = status;
    }
    public static FileReference CreateFromFullPath(string fullPath)
    {
      var status = string.IsNullOrEmpty(fullPath) ? FileReferenceStatus.Unknown : File.Exists(fullPath) ? FileReferenceStatus.FileFound : FileReferenceStatus.FileNotFound;
      return new FileReference(fullPath, null, null, status);
    }
    public static FileReference CreateFromFullAndRelativePaths(string fullPath, string relativePath)
    {
      var r = CreateFromFullPath(fullPath);
      r.RelativePath = relativePath;
      return r;
    }
    public string FullPath { get; private set; }
    public string RelativePath { get; private set; }
    public ContentHash ContentHash { get; private set; }
    public FileReferenceStatus FullPathStatus { get; private set; }
    public bool IsSet => !string.IsNullOrEmpty(FullPath) || !string.IsNullOrEmpty(RelativePath);
    /// <summary>
    /// Dispose does nothing in this stub, unlike the host's file reference, which releases its
    /// native object.
    /// </summary>
    public void Dispose() { }
  }
}
