// Stand-in for the shared store that copies of a program open by file path: a value of type T
// with a version that changes on every write.
using System;

namespace TelteRa.IPC
{
  public abstract class IPCDatabase<T> : IDisposable where T : class
  {
    public T GetData() => GetData(out _);

    /// <summary>The stored value (null when nothing is stored) and the version it has.</summary>
    public abstract T GetData(out Guid version);

    /// <summary>Stores the value under a new version.</summary>
    public abstract void SetData(T data);

    /// <summary>The version of the stored value; Guid.Empty when nothing is stored.</summary>
    public abstract Guid GetVersion();

    public virtual void Dispose() { }
  }
}
