// Stand-in for the host's named-callback parameters: a typed bag of values.
using System;
using System.Collections.Generic;

namespace Rhino.Runtime
{
  public class NamedParametersEventArgs : EventArgs, IDisposable
  {
    readonly Dictionary<string, object> m_values = new Dictionary<string, object>(StringComparer.Ordinal);
    public NamedParametersEventArgs() { }

    public void Set(string name, string value) { m_values[name] = value; }
    public void Set(string name, bool value) { m_values[name] = value; }
    public void Set(string name, int value) { m_values[name] = value; }
    public void Set(string name, uint value) { m_values[name] = value; }
    public void Set(string name, double value) { m_values[name] = value; }
    public void Set(string name, Guid value) { m_values[name] = value; }
    public void Set(string name, IEnumerable<string> values) { m_values[name] = new List<string>(values).ToArray(); }
    public void Set(string name, IEnumerable<Guid> values) { m_values[name] = new List<Guid>(values).ToArray(); }
    public void Set(string name, Geometry.Point3d value) { m_values[name] = value; }
    public void Set(string name, IEnumerable<Geometry.Point3d> values) { m_values[name] = new List<Geometry.Point3d>(values).ToArray(); }
    public void Set(string name, System.Drawing.Color value) { m_values[name] = value; }
    public void Set(string name, RhinoDoc value) { m_values[name] = value; }
    public void Set(string name, IntPtr value) { m_values[name] = value; }
    public void Set(string name, DocObjects.ViewportInfo value) { m_values[name] = value; }
    public void Set(string name, Geometry.GeometryBase value) { m_values[name] = new[] { value }; }
    public void Set(string name, IEnumerable<Geometry.GeometryBase> values) { m_values[name] = new List<Geometry.GeometryBase>(values).ToArray(); }
    public void SetWindowHandle(string name, IntPtr value) { m_values[name] = value; }
    public void SetWindowImageHandle(string name, IntPtr value) { m_values[name] = value; }

    bool TryGet<T>(string name, out T value)
    {
      if (m_values.TryGetValue(name, out var v) && v is T t) { value = t; return true; }
      value = default(T);
      return false;
    }
    public bool TryGetString(string name, out string value) { return TryGet(name, out value); }
    public bool TryGetBool(string name, out bool value) { return TryGet(name, out value); }
    public bool TryGetInt(string name, out int value) { return TryGet(name, out value); }
    public bool TryGetUnsignedInt(string name, out uint value) { return TryGet(name, out value); }
    public bool TryGetDouble(string name, out double value) { return TryGet(name, out value); }
    public bool TryGetGuid(string name, out Guid value) { return TryGet(name, out value); }
    public bool TryGetPoint(string name, out Geometry.Point3d value) { return TryGet(name, out value); }
    public bool TryGetPoints(string name, out Geometry.Point3d[] value) { return TryGet(name, out value); }
    public bool TryGetColor(string name, out System.Drawing.Color value) { return TryGet(name, out value); }
    public bool TryGetRhinoDoc(string name, out RhinoDoc value) { return TryGet(name, out value); }
    public bool TryGetWindowHandle(string name, out IntPtr value) { return TryGet(name, out value); }
    /// <summary>A pointer set with Set(name, IntPtr).</summary>
    public bool TryGetUnmangedPointer(string name, out IntPtr value) { return TryGet(name, out value); }
    public void Set(string name, IEnumerable<DocObjects.RhinoObject> values) { m_values[name] = new List<DocObjects.RhinoObject>(values).ToArray(); }
    public bool TryGetRhinoObjects(string name, out DocObjects.RhinoObject[] value) { return TryGet(name, out value); }
    public bool TryGetStrings(string name, out string[] value) { return TryGet(name, out value); }
    public bool TryGetGuids(string name, out Guid[] value) { return TryGet(name, out value); }
    public bool TryGetViewport(string name, out DocObjects.ViewportInfo value) { return TryGet(name, out value); }
    public bool TryGetGeometry(string name, out Geometry.GeometryBase[] value) { return TryGet(name, out value); }
    /// <summary>
    /// Dispose does nothing in this stub, so the values stay readable; RhinoCommon's Dispose frees
    /// the native parameter store.
    /// </summary>
    public void Dispose() { }
  }
}
