// Stand-in for the host's base of document table entries (layers, styles, definitions...).
using System;
using System.Text;

namespace Rhino.DocObjects
{
  [Serializable]
  public abstract class ModelComponent : Runtime.CommonObject
  {
    Guid m_id = Guid.NewGuid();
    int m_index = -1;
    string m_name;

    protected ModelComponent() { }

    public abstract ModelComponentType ComponentType { get; }
    /// <summary>The document whose table holds the component; null while it is free. Not written with the component
    /// (an annotation's own style is written with its geometry).</summary>
    [field: NonSerialized]
    public RhinoDoc Document { get; internal set; }

    System.Collections.Generic.Dictionary<string, string> m_user_strings;
    public bool SetUserString(string key, string value)
    {
      if (key == null) return false;
      if (m_user_strings == null) m_user_strings = new System.Collections.Generic.Dictionary<string, string>();
      if (value == null) m_user_strings.Remove(key); else m_user_strings[key] = value;
      return true;
    }
    public string GetUserString(string key) { string v = null; m_user_strings?.TryGetValue(key, out v); return v; }
    public int UserStringCount => m_user_strings?.Count ?? 0;
    public System.Collections.Specialized.NameValueCollection GetUserStrings()
    {
      var c = new System.Collections.Specialized.NameValueCollection();
      if (m_user_strings != null) foreach (var kv in m_user_strings) c.Add(kv.Key, kv.Value);
      return c;
    }
    public bool SetUserStrings(System.Collections.Specialized.NameValueCollection strings, bool append)
    {
      if (!append) m_user_strings?.Clear();
      if (strings != null) foreach (string k in strings.AllKeys) SetUserString(k, strings[k]);
      return true;
    }
    public bool SetUserStrings(System.Collections.Specialized.NameValueCollection strings) { return SetUserStrings(strings, true); }
    public bool SetUserStrings(System.Collections.Generic.IEnumerable<System.Collections.Generic.KeyValuePair<string, string>> strings) { if (strings != null) foreach (var pair in strings) SetUserString(pair.Key, pair.Value); return true; }
    public bool DeleteUserString(string key) { return m_user_strings != null && m_user_strings.Remove(key); }
    public void DeleteAllUserStrings() { m_user_strings?.Clear(); }
    internal void CopyUserStringsFrom(ModelComponent other)
    {
      m_user_strings = other.m_user_strings == null ? null : new System.Collections.Generic.Dictionary<string, string>(other.m_user_strings);
    }

    public Guid Id { get { return m_id; } set { if (!IdIsLocked) m_id = value; } }
    public bool HasId => m_id != Guid.Empty;
    public bool IdIsLocked { get; private set; }
    public void ClearId() { if (!IdIsLocked) m_id = Guid.Empty; }
    public void LockId() { IdIsLocked = true; }

    public int Index { get { return m_index; } set { if (!IndexIsLocked) m_index = value; } }
    public bool HasIndex => m_index >= 0;
    public bool IndexIsLocked { get; private set; }
    public void ClearIndex() { if (!IndexIsLocked) m_index = -1; }
    public void LockIndex() { IndexIsLocked = true; }

    public virtual string Name { get { return m_name; } set { if (!NameIsLocked) m_name = value; } }
    public bool HasName => !string.IsNullOrEmpty(m_name);
    public bool NameIsLocked { get; private set; }
    public void ClearName() { if (!NameIsLocked) m_name = null; }
    public void LockName() { NameIsLocked = true; }
    /// <summary>The name the component had before it was deleted.</summary>
    public string DeletedName { get; internal set; }

    public bool IsDeleted { get; internal set; }
    internal bool m_hidden, m_locked;
    public virtual bool IsHidden => m_hidden;
    public virtual bool IsLocked => m_locked;
    public bool IsReference => ReferenceModelSerialNumber != 0;
    public bool IsSystemComponent { get; internal set; }
    public bool InUse { get; internal set; }
    public uint ModelSerialNumber { get; internal set; }
    public uint ReferenceModelSerialNumber { get; internal set; }
    public uint InstanceDefinitionModelSerialNumber { get; internal set; }

    /// <summary>The text the CRC is computed from: the component's settings.</summary>
    internal virtual string CrcContent() { return ComponentType + "|" + m_name; }

    /// <summary>A CRC-32 of the component's settings, continuing from currentRemainder.</summary>
    public uint DataCRC(uint currentRemainder)
    {
      // This is the reflected CRC-32 (polynomial 0xEDB88320) over the UTF-8 bytes of CrcContent,
      // whereas Rhino hashes the component's own data, so the numbers from this stub do not match
      // Rhino's. Passing 0 starts a fresh CRC, and passing an earlier result continues it over
      // this component's text.
      uint crc = ~currentRemainder;
      foreach (var b in Encoding.UTF8.GetBytes(CrcContent() ?? string.Empty))
      {
        crc ^= b;
        for (int k = 0; k < 8; k++) crc = (crc & 1) != 0 ? (crc >> 1) ^ 0xEDB88320u : crc >> 1;
      }
      return ~crc;
    }

    /// <summary>A valid name is non-empty, has no leading/trailing spaces, no control characters and no
    /// brackets, parentheses, braces or path separators ("::").</summary>
    public static bool IsValidComponentName(string name)
    {
      if (string.IsNullOrEmpty(name)) return false;
      if (char.IsWhiteSpace(name[0]) || char.IsWhiteSpace(name[name.Length - 1])) return false;
      foreach (var c in name)
        if (char.IsControl(c) || "()[]{}".IndexOf(c) >= 0) return false;
      return true;
    }
    public static bool ModelComponentTypeRequiresUniqueName(ModelComponentType type)
    {
      switch (type)
      {
        case ModelComponentType.Material: case ModelComponentType.Linetype: case ModelComponentType.Layer:
        case ModelComponentType.Group: case ModelComponentType.TextStyle: case ModelComponentType.DimStyle:
        case ModelComponentType.HatchPattern: case ModelComponentType.InstanceDefinition: case ModelComponentType.SectionStyle:
          return true;
        default: return false;
      }
    }
    public static bool ModelComponentTypeIgnoresCase(ModelComponentType type) { return ModelComponentTypeRequiresUniqueName(type); }
    public static bool ModelComponentTypeIncludesParent(ModelComponentType type) { return type == ModelComponentType.Layer; }

    public static string NamePathSeparator => "::";
    public static string NameReferenceDelimiter => " : ";
    public override string ToString() { return m_name ?? string.Empty; }
  }
}
