// Stand-in for the data a command gets to replay its history record.
using System;

namespace Rhino.DocObjects
{
  public class ReplayHistoryData : IDisposable
  {
    readonly HistoryRecord m_record;
    internal ReplayHistoryData(RhinoDoc doc, HistoryRecord record, RhinoObject[] results)
    {
      Document = doc; m_record = record;
      Results = Array.ConvertAll(results ?? new RhinoObject[0], o => new ReplayHistoryResult(doc, o));
    }
    public RhinoDoc Document { get; }
    public int HistoryVersion => m_record.Version;
    public ReplayHistoryResult[] Results { get; private set; }
    /// <summary>Takes the results in the given order (a command that reorders its results puts them back).</summary>
    public void UpdateResultArray(ReplayHistoryResult[] results) { if (results != null) Results = results; }
    bool TryGet<T>(int id, out T value)
    {
      if (m_record.m_values.TryGetValue(id, out var o) && o is T t) { value = t; return true; }
      value = default(T); return false;
    }
    public bool TryGetInt(int id, out int value) { return TryGet(id, out value); }
    public bool TryGetInts(int id, out int[] values) { return TryGet(id, out values); }
    public bool TryGetBool(int id, out bool value) { return TryGet(id, out value); }
    public bool TryGetDouble(int id, out double value) { return TryGet(id, out value); }
    public bool TryGetDoubles(int id, out double[] values) { return TryGet(id, out values); }
    public bool TryGetString(int id, out string value) { return TryGet(id, out value); }
    public bool TryGetGuid(int id, out Guid value) { return TryGet(id, out value); }
    public bool TryGetGuids(int id, out Guid[] values) { return TryGet(id, out values); }
    /// <summary>The point kept on an object: where it was picked, moved with the object when the object was moved.</summary>
    public bool TryGetPoint3dOnObject(int id, out Geometry.Point3d value)
    {
      value = Geometry.Point3d.Unset;
      if (!TryGet(id, out HistoryRecord.PointOnObject p)) return false;
      value = p.Point;
      return true;
    }
    public ObjRef GetRhinoObjRef(int id) { TryGet(id, out ObjRef value); return value; }
    public bool TryGetPoint3d(int id, out Geometry.Point3d value) { return TryGet(id, out value); }
    /// <summary>A new result with no object yet: its first Update adds the object to the document.</summary>
    public ReplayHistoryResult AppendHistoryResult() { return new ReplayHistoryResult(Document, null); }
    public void Dispose() { }
  }
}
