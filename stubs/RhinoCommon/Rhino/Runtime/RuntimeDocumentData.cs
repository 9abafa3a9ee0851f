// Stand-in for the host's per-document run-time data: values kept by key for the session.
using System;
using System.Collections.Generic;

namespace Rhino.Runtime
{
  public class RuntimeDocumentData
  {
    readonly RhinoDoc m_doc;
    readonly Dictionary<object, object> m_values = new Dictionary<object, object>();
    internal RuntimeDocumentData(RhinoDoc doc) { m_doc = doc; }
    public bool ContainsKey(object key) { return m_values.ContainsKey(key); }
    public bool TryGetValue(object key, out object value) { return m_values.TryGetValue(key, out value); }
    /// <summary>The value under the key when it is a T, else null.</summary>
    public T TryGetValue<T>(object key) where T : class { return m_values.TryGetValue(key, out var value) ? value as T : null; }
    public object this[object key] { get { m_values.TryGetValue(key, out var value); return value; } set { m_values[key] = value; } }
    public object GetValue(object key, Func<RhinoDoc, object> newValue)
    {
      if (!m_values.TryGetValue(key, out var value) && newValue != null)
        m_values[key] = value = newValue(m_doc);
      return value;
    }
    public T GetValue<T>(Func<RhinoDoc, T> newValue) where T : class { return GetValue(typeof(T), d => newValue(d)) as T; }
    public T GetValue<T>(object key, Func<RhinoDoc, T> newValue) where T : class { return GetValue(key, d => (object)newValue(d)) as T; }
    public void SetValue(object key, object value) { m_values[key] = value; }
    public bool Remove(object key) { return m_values.Remove(key); }
  }
}
