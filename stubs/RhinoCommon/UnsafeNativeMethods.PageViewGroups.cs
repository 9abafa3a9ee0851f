// Stand-in for the CAD host's native interop: the sort order of a document's layout groups.
using System;
using System.Runtime.InteropServices;

internal static partial class UnsafeNativeMethods
{
  /// <summary>Sorts the document's layout groups in the order of the group indices in the array.</summary>
  internal static void CRhinoPageViewGroupTable_UpdateSortIndices(uint docSerialNumber, IntPtr pConstIndices, bool recordUndo)
  {
    var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    var indices = pConstIndices == IntPtr.Zero ? null : GCHandle.FromIntPtr(pConstIndices).Target as Rhino.Runtime.InteropWrappers.SimpleArrayInt;
    if (doc == null || indices == null) return;
    doc.PageViewGroups.UpdateSortIndices(indices.ToArray());
  }
}
