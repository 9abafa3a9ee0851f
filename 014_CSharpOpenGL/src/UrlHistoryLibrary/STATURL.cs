/*
 * Matches the native entry field for field; sequential layout with Unicode strings lets native
 * calls fill a by-ref copy in place.
 */
using System.Runtime.InteropServices;

namespace UrlHistoryLibrary
{
    /// <summary>
    /// One entry of the browser's URL history (STATURL in urlhist.h).
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct STATURL
    {
        public int cbSize;
        [MarshalAs(UnmanagedType.LPWStr)] public string pwcsUrl;
        [MarshalAs(UnmanagedType.LPWStr)] public string pwcsTitle;
        public System.Runtime.InteropServices.ComTypes.FILETIME ftLastVisited;
        public System.Runtime.InteropServices.ComTypes.FILETIME ftLastUpdated;
        public System.Runtime.InteropServices.ComTypes.FILETIME ftExpires;
        public STATURLFLAGS dwFlags;

        /// <summary>
        /// URL and Title just return the marshalled fields, which are null when the entry had no
        /// string.
        /// </summary>
        public string URL
        {
            get { return pwcsUrl; }
        }

        public string Title
        {
            get { return pwcsTitle; }
        }
    }
}
