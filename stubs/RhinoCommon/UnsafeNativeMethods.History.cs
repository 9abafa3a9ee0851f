// Stand-in for the host's native history calls: the pointers are handles to the managed objects.
using System;
using System.Runtime.InteropServices;

internal static partial class UnsafeNativeMethods
{
  static T FromHandle<T>(IntPtr p) where T : class
  {
    if (p == IntPtr.Zero) return null;
    var handle = GCHandle.FromIntPtr(p);
    var target = handle.Target as T;
    handle.Free();
    return target;
  }

  /// <summary>Gives the object the history record.</summary>
  internal static bool CRhinoObject_SetHistory(IntPtr pRhinoObject, IntPtr pHistoryRecord)
  {
    var obj = FromHandle<Rhino.DocObjects.RhinoObject>(pRhinoObject);
    var record = FromHandle<Rhino.DocObjects.HistoryRecord>(pHistoryRecord);
    return obj != null && obj.SetHistory(record);
  }

  /// <summary>
  /// Tells the history manager an input object is about to go: the objects made from it by history
  /// lose their record, as they can no longer be rebuilt from it.
  /// </summary>
  internal static void RhinoHistoryManager_DeleteObjectHelper(uint docSerialNumber, IntPtr pConstRhinoObject)
  {
    var obj = FromHandle<Rhino.DocObjects.RhinoObject>(pConstRhinoObject);
    var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    if (obj == null || doc == null) return;
    foreach (var other in doc.Objects)
      if (other != null && other.HasHistoryRecord() && Array.IndexOf(other.HistoryParents(), obj.Id) >= 0)
        other.DeleteHistoryRecord();
  }
}
