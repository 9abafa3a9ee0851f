/*
 * Wraps one file in the stage directory as storage, keeping the last loaded or stored content in
 * LastState. A new instance either asks RhinoCode.Stage for a fresh file path or adopts an
 * existing file path or URI, and it loads immediately. Store writes the bytes to disk and records
 * them. Equality and hashing compare URIs only, unless a comparison that includes contents is
 * requested.
 */
using System;
using System.IO;

namespace Rhino.Runtime.Code.Storage
{
  public class StageStorage : IEquatable<StageStorage>
  {
    public static string StageDirectory { get; } = RhinoCode.Stage.Directory;

    public StorageState LastState { get; protected set; }
    public Uri Uri { get; protected set; }

    protected readonly string m_filePath = string.Empty;

    public StageStorage()
    {
      // Uri must be set before Load, because each StorageState that Load builds carries Uri. If
      // the new stage file is not on disk yet, Load records an initial state instead of reading.
      m_filePath = RhinoCode.Stage.New();
      Uri = CreateUri(m_filePath);
      Load();
    }

    public StageStorage(Uri uri) : this(uri.ToNormPath()) { }

    public StageStorage(string filePath)
    {
      m_filePath = filePath;
      Uri uri = CreateUri(m_filePath);

      // Rejects, in this order, a path that yields no URI, a non-file URI, and a file that does
      // not exist, each with a plain Exception.
      if (uri is not null)
      {
        if (!uri.IsFile) throw new Exception($"\"{m_filePath}\" is not a stage file path");

        if (File.Exists(m_filePath))
        {
          Uri = uri;
          Load();
        }
        else throw new Exception($"\"{m_filePath}\" does not exist");
      }
      else throw new Exception($"\"{m_filePath}\" is not a valid file uri");
    }

    public virtual StorageState Load()
    {
      if (File.Exists(m_filePath))
      {
        LastState = new StorageState(Uri, new StorageData(File.ReadAllBytes(m_filePath)), StorageEvent.Load);
      }
      else
      {
        LastState = StorageState.Init(Uri);
      }
      return LastState;
    }

    public virtual void Store(StorageData data)
    {
      m_filePath.WriteFile(data.Bytes);
      LastState = new StorageState(Uri, data, StorageEvent.Store);
    }

    #region Last Write
    public virtual DateTime GetLastWrite()
    {
      if (File.Exists(m_filePath))
        return File.GetLastWriteTime(m_filePath).ToUniversalTime();
      else
        throw new StorageException($"File does not exist at {m_filePath}");
    }
    #endregion

    #region Declarations
    protected Uri CreateUri(string value)
    {
      return value.ToUri(Uri.UriSchemeFile);
    }
    #endregion

    #region IEquatable
    public static bool operator !=(StageStorage left, StageStorage right) => !(left == right);
    public static bool operator ==(StageStorage left, StageStorage right)
    {
      if (left is null) return right is null;
      return left.Equals(right);
    }

    public bool Equals(StageStorage other, StorageComparison comparisonType)
    {
      if (other is null) return false;

      switch (comparisonType)
      {
        case StorageComparison.Uri:
          return Uri.Equals(other.Uri);
        case StorageComparison.UriAndContents:
          // Compares this instance's cached LastState with a fresh read of the other file. That
          // read also replaces the other instance's LastState.
          return Uri.Equals(other.Uri) && LastState.Data == other.Load().Data;
        default:
          return false;
      }
    }

    public bool Equals(StageStorage other)
    {
      return Equals(other, StorageComparison.Uri);
    }

    public override bool Equals(object obj)
    {
      if (obj is null) return false;
      // Because obj is typed as object, this is a reference check, not the StageStorage operator.
      if (this == obj) return true;
      return Equals(obj as StageStorage);
    }

    public override int GetHashCode()
    {
      // Hashing by Uri stays consistent with the Uri-based Equals; a null Uri hashes to 0.
      return Uri?.GetHashCode() ?? default;
    }
    #endregion
  }
}
