// Stand-in for the CAD host's native interop: the display settings and pipeline calls (nothing is drawn).
using System;

internal static partial class UnsafeNativeMethods
{
  /// <summary>Whether the host's display modes are edited in its Eto panel: the stand-in host has only Eto panels.</summary>
  internal static bool RHC_EtoDisplayModes() { return true; }

  /// <summary>Sends the pipeline's queued drawing: nothing is drawn here.</summary>
  internal static void CRhinoDisplayPipeline_Flush(IntPtr pPipeline) { }
}
