// Stand-in for the host's string-keyed dictionary of storable values (user data dictionaries).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Collections
{
  [Serializable]
  public class ArchivableDictionary : IDictionary<string, object>
  {
    readonly Dictionary<string, object> m_items = new Dictionary<string, object>(StringComparer.Ordinal);

    public ArchivableDictionary() { }
    public ArchivableDictionary(int version) { Version = version; }
    public ArchivableDictionary(int version, string name) { Version = version; Name = name; }

    public int Version { get; set; }
    public string Name { get; set; }
    public int Count => m_items.Count;
    public bool IsReadOnly => false;
    public ICollection<string> Keys => m_items.Keys;
    public ICollection<object> Values => m_items.Values;
    public object this[string key] { get { return m_items[key]; } set { m_items[key] = value; } }

    public bool ContainsKey(string key) { return key != null && m_items.ContainsKey(key); }
    public bool Remove(string key) { return key != null && m_items.Remove(key); }
    public void Clear() { m_items.Clear(); }
    public void Add(string key, object value) { m_items.Add(key, value); }
    public bool TryGetValue(string key, out object value) { value = null; return key != null && m_items.TryGetValue(key, out value); }

    public bool Set(string key, object value) { if (key == null) return false; m_items[key] = value; return true; }
    public bool Set(string key, bool value) { return Set(key, (object)value); }
    public bool Set(string key, int value) { return Set(key, (object)value); }
    public bool Set(string key, double value) { return Set(key, (object)value); }
    public bool Set(string key, string value) { return Set(key, (object)value); }
    public bool Set(string key, Guid value) { return Set(key, (object)value); }
    public bool Set(string key, ArchivableDictionary value) { return Set(key, (object)value); }

    bool TryGet<T>(string key, out T value)
    {
      value = default(T);
      if (key == null || !m_items.TryGetValue(key, out var v) || !(v is T t)) return false;
      value = t;
      return true;
    }
    public bool TryGetBool(string key, out bool value) { return TryGet(key, out value); }
    public bool TryGetInteger(string key, out int value) { return TryGet(key, out value); }
    public bool TryGetDouble(string key, out double value) { return TryGet(key, out value); }
    public bool TryGetString(string key, out string value) { return TryGet(key, out value); }
    public bool TryGetGuid(string key, out Guid value) { return TryGet(key, out value); }
    public bool TryGetDictionary(string key, out ArchivableDictionary value) { return TryGet(key, out value); }

    public bool GetBool(string key) { return (bool)m_items[key]; }
    public bool GetBool(string key, bool defaultValue) { return TryGetBool(key, out var v) ? v : defaultValue; }
    public int GetInteger(string key) { return (int)m_items[key]; }
    public int GetInteger(string key, int defaultValue) { return TryGetInteger(key, out var v) ? v : defaultValue; }
    public double GetDouble(string key) { return (double)m_items[key]; }
    public double GetDouble(string key, double defaultValue) { return TryGetDouble(key, out var v) ? v : defaultValue; }
    public string GetString(string key) { return (string)m_items[key]; }
    public string GetString(string key, string defaultValue) { return TryGetString(key, out var v) ? v : defaultValue; }
    public Guid GetGuid(string key) { return (Guid)m_items[key]; }
    public Guid GetGuid(string key, Guid defaultValue) { return TryGetGuid(key, out var v) ? v : defaultValue; }
    public ArchivableDictionary GetDictionary(string key) { return (ArchivableDictionary)m_items[key]; }

    public void AddContentsFrom(ArchivableDictionary source) { if (source != null) foreach (var kv in source.m_items) m_items[kv.Key] = kv.Value; }
    public ArchivableDictionary Clone()
    {
      var d = new ArchivableDictionary(Version, Name);
      foreach (var kv in m_items) d.m_items[kv.Key] = kv.Value is ArchivableDictionary sub ? sub.Clone() : kv.Value;
      return d;
    }

    void ICollection<KeyValuePair<string, object>>.Add(KeyValuePair<string, object> item) { Add(item.Key, item.Value); }
    bool ICollection<KeyValuePair<string, object>>.Contains(KeyValuePair<string, object> item) { return ((ICollection<KeyValuePair<string, object>>)m_items).Contains(item); }
    void ICollection<KeyValuePair<string, object>>.CopyTo(KeyValuePair<string, object>[] array, int arrayIndex) { ((ICollection<KeyValuePair<string, object>>)m_items).CopyTo(array, arrayIndex); }
    bool ICollection<KeyValuePair<string, object>>.Remove(KeyValuePair<string, object> item) { return ((ICollection<KeyValuePair<string, object>>)m_items).Remove(item); }
    public IEnumerator<KeyValuePair<string, object>> GetEnumerator() { return m_items.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
