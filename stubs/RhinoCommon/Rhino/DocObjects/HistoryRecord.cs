// Stand-in for the host's history record: the values a command stores, by slot, to rebuild its result later.
using System;
using System.Collections.Generic;

namespace Rhino.DocObjects
{
  public class HistoryRecord : IDisposable
  {
    internal readonly Dictionary<int, object> m_values = new Dictionary<int, object>();
    public HistoryRecord(Commands.Command command, int version) { Command = command; Version = version; }
    internal Commands.Command Command { get; }
    internal int Version { get; private set; }
    public bool SetHistoryVersion(int version) { Version = version; return true; }
    /// <summary>A handle to the record, read back by the host's native calls.</summary>
    public IntPtr Handle => System.Runtime.InteropServices.GCHandle.ToIntPtr(System.Runtime.InteropServices.GCHandle.Alloc(this));
    public bool SetInt(int id, int value) { m_values[id] = value; return true; }
    public bool SetInts(int id, IEnumerable<int> values) { m_values[id] = new List<int>(values).ToArray(); return true; }
    public bool SetBool(int id, bool value) { m_values[id] = value; return true; }
    public bool SetDouble(int id, double value) { m_values[id] = value; return true; }
    public bool SetDoubles(int id, IEnumerable<double> values) { m_values[id] = new List<double>(values).ToArray(); return true; }
    public bool SetString(int id, string value) { m_values[id] = value; return true; }
    public bool SetGuid(int id, Guid value) { m_values[id] = value; return true; }
    public bool SetGuids(int id, IEnumerable<Guid> values) { m_values[id] = new List<Guid>(values ?? new Guid[0]).ToArray(); return true; }
    public bool SetObjRef(int id, ObjRef value) { m_values[id] = value; return true; }
    public bool SetPoint3d(int id, Geometry.Point3d value) { m_values[id] = value; return true; }
    /// <summary>Keeps a point picked on an object, with the object it was picked on.</summary>
    public bool SetPoint3dOnObject(int id, ObjRef objref, Geometry.Point3d value)
    {
      if (objref == null || !value.IsValid) return false;
      m_values[id] = new PointOnObject { Object = objref, Point = value };
      return true;
    }
    internal sealed class PointOnObject { public ObjRef Object; public Geometry.Point3d Point; }
    public void Dispose() { }
  }
}
