/*
 * Imports Win32 LoadLibrary; SetLastError keeps the error code readable through
 * Marshal.GetLastWin32Error.
 */
using System;
using System.Runtime.InteropServices;

namespace GrasshopperPlugin
{
  internal class UnsafeNativeMethods
  {
    [DllImport("kernel32", SetLastError = true)]
    internal static extern IntPtr LoadLibrary(string lpFileName);
  }
}
