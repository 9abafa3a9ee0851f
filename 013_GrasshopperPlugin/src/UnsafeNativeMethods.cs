/*
 * Binds the Windows LoadLibrary function, and SetLastError keeps its error code for
 * Marshal.GetLastWin32Error.
 */
using System;
using System.Runtime.InteropServices;

namespace GrasshopperPlugin
{
  class UnsafeNativeMethods
  {
    [DllImport("kernel32", SetLastError = true)]
    internal static extern IntPtr LoadLibrary(string lpFileName);
  }
}
