// Stand-in for the host's native search for plug-ins of an earlier installed version.
using System;

internal static partial class UnsafeNativeMethods
{
  /// <summary>Fills the lists with the plug-ins of an earlier version to migrate; returns their count. No earlier version is installed beside the stand-in host.</summary>
  internal static int RHC_GetMigrationPlugins(IntPtr pGuids, IntPtr pNames, IntPtr pPaths) { return 0; }
}
