/*
 * Exposes the browser history store to C# through COM interop. Calls dispatch by vtable slot, so
 * moving or inserting a member sends every later call to the wrong native method.
 */
using System;
using System.Runtime.InteropServices;

namespace UrlHistoryLibrary
{
    /// <summary>
    /// The browser's URL history store (IUrlHistoryStg2 in urlhist.h, with the methods of
    /// IUrlHistoryStg first, in the interface's order).
    /// </summary>
    [ComImport, Guid("AFA0DC11-C313-11D0-831A-00C04FD5AE38"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IUrlHistoryStg2
    {
        void AddUrl([MarshalAs(UnmanagedType.LPWStr)] string pocsUrl, [MarshalAs(UnmanagedType.LPWStr)] string pocsTitle, ADDURL_FLAG dwFlags);
        void DeleteUrl([MarshalAs(UnmanagedType.LPWStr)] string pocsUrl, int dwFlags);
        void QueryUrl([MarshalAs(UnmanagedType.LPWStr)] string pocsUrl, STATURL_QUERYFLAGS dwFlags, ref STATURL lpSTATURL);
        void BindToObject([MarshalAs(UnmanagedType.LPWStr)] string pocsUrl, ref UUID riid, [MarshalAs(UnmanagedType.IUnknown)] out object ppvOut);
        /// <summary>
        /// A getter in its own slot that returns the enumerator as a bare IUnknown rather than a
        /// typed interface.
        /// </summary>
        object EnumUrls { [return: MarshalAs(UnmanagedType.IUnknown)] get; }
        /// <summary>
        /// fWriteHistory carries a Win32 BOOL as an int.
        /// </summary>
        void AddUrlAndNotify([MarshalAs(UnmanagedType.LPWStr)] string pocsUrl, [MarshalAs(UnmanagedType.LPWStr)] string pocsTitle, int dwFlags, int fWriteHistory, [MarshalAs(UnmanagedType.IUnknown)] object poctNotify, [MarshalAs(UnmanagedType.IUnknown)] object punkISFolder);
        void ClearHistory();
    }
}
