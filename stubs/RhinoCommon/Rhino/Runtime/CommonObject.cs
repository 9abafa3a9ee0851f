// Stand-in for the host's base of geometry and attribute objects.
using System;

namespace Rhino.Runtime
{
  [Serializable]
  public abstract class CommonObject : IDisposable
  {
    bool m_disposed;
    public virtual bool IsValid => !m_disposed;
    public bool IsDocumentControlled { get; internal set; }
    /// <summary>Whether objects are checked for corruption as they are made (a debugging switch).</summary>
    public static bool PerformCorruptionTesting { get; set; }
    public bool Disposed => m_disposed;
    public void Dispose() { Dispose(true); GC.SuppressFinalize(this); }
    protected virtual void Dispose(bool disposing) { m_disposed = true; }
    public static string EmptyUserString => string.Empty;
    Collections.ArchivableDictionary m_user_dictionary;
    /// <summary>Dictionary of values stored with the object.</summary>
    public Collections.ArchivableDictionary UserDictionary => m_user_dictionary ?? (m_user_dictionary = new Collections.ArchivableDictionary());
    public bool IsValidWithLog(out string log) { log = IsValid ? string.Empty : "not valid"; return IsValid; }
  }
}
