// Stand-in for the CAD host's native render window side-pane UI: a test rendering back end made for a document
// is a managed record behind a handle; the stand-in renderer brings no side-pane tabs and no extra side panes.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

internal static partial class UnsafeNativeMethods
{
  sealed class TestRenderingBackEnd
  {
    public uint DocumentSerialNumber;
    public Guid Id;
    /// <summary>The main side-pane tabs by id, with their captions (none for the stand-in renderer).</summary>
    public readonly Dictionary<Guid, string> Tabs = new Dictionary<Guid, string>();
    /// <summary>The extra side panes with their positions (none for the stand-in renderer).</summary>
    public readonly Dictionary<IntPtr, int> ExtraPanes = new Dictionary<IntPtr, int>();
  }

  static TestRenderingBackEnd BackEnd(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as TestRenderingBackEnd; }

  /// <summary>Makes the back end for the document, under the id; zero when no document has that serial number.</summary>
  internal static IntPtr RdkRenderWindowSidePaneUI_CreateTestRenderingBackEnd(uint documentSerialNumber, Guid id)
  {
    if (Rhino.RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber) == null) return IntPtr.Zero;
    return GCHandle.ToIntPtr(GCHandle.Alloc(new TestRenderingBackEnd { DocumentSerialNumber = documentSerialNumber, Id = id }));
  }

  internal static void RdkRenderWindowSidePaneUI_GetMainSidePaneTabIds(IntPtr backEnd, IntPtr parent, IntPtr idsArray)
  {
    var b = BackEnd(backEnd);
    var ids = Rhino.Runtime.InteropWrappers.SimpleArrayGuid.FromPointer(idsArray);
    if (b == null || ids == null) return;
    foreach (var id in b.Tabs.Keys) ids.Append(id);
  }

  internal static void RdkRenderWindowSidePaneUI_GetMainSidePaneTabCaption(IntPtr backEnd, Guid tabId, IntPtr stringHolder)
  {
    var b = BackEnd(backEnd);
    if (b != null && b.Tabs.TryGetValue(tabId, out var caption)) Rhino.Runtime.InteropWrappers.StringWrapper.SetStringOnPointer(stringHolder, caption);
  }

  /// <summary>The native page of a tab: the stand-in has no native windows (zero).</summary>
  internal static IntPtr RdkRenderWindowSidePaneUI_GetMainSidePanePageHandle(IntPtr backEnd, Guid tabId, IntPtr parent) { return IntPtr.Zero; }

  internal static void RdkRenderWindowSidePaneUI_GetExtraSidePaneHandles(IntPtr backEnd, IntPtr handlesArray)
  {
    var b = BackEnd(backEnd);
    var handles = Rhino.Runtime.InteropWrappers.SimpleArrayIntPtr.FromPointer(handlesArray);
    if (b == null || handles == null) return;
    foreach (var pane in b.ExtraPanes.Keys) handles.Add(pane);
  }

  /// <summary>The side of the render window an extra pane sits on; -1 for an unknown pane.</summary>
  internal static int RdkRenderWindowSidePaneUI_GetExtraSidePanePosition(IntPtr backEnd, IntPtr pane)
  {
    var b = BackEnd(backEnd);
    return b != null && b.ExtraPanes.TryGetValue(pane, out var position) ? position : -1;
  }
}
