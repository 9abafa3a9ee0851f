// Stand-in for the host's base of geometry and attribute objects.
using System;

namespace Rhino.Runtime
{
  [Serializable]
  public abstract class CommonObject : IDisposable, System.Runtime.Serialization.ISerializable
  {
    /// <summary>Binary serialization writes the object's fields (see FieldSerializationProxy).</summary>
    public virtual void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
    {
      FieldSerializationProxy.Write(this, info);
    }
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
    DocObjects.Custom.UserDataList m_user_data;
    /// <summary>The custom data attached to the object.</summary>
    public DocObjects.Custom.UserDataList UserData => m_user_data ?? (m_user_data = new DocObjects.Custom.UserDataList());
    public bool HasUserData => m_user_data != null && m_user_data.Count > 0;
    public bool IsValidWithLog(out string log) { log = IsValid ? string.Empty : "not valid"; return IsValid; }
  }
}
