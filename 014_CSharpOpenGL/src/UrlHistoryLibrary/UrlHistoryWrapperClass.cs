/*
 * Wraps the Windows URL history COM store so managed code can add history entries and walk the
 * existing ones. UrlHistoryWrapperClass creates the store object once and holds it through its
 * IUrlHistoryStg2 interface. GetEnumerator hands out a STATURLEnumerator that pulls entries one at
 * a time until the store reports none left. URL_Helper builds on these to collect entries that
 * start with one of two fixed prefixes and to add a single URL with a title. The enums carry the
 * flag values passed to the COM calls.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace UrlHistoryLibrary
{
    public class UrlHistoryWrapperClass
    {
        UrlHistoryClass urlHistory;
        IUrlHistoryStg2 obj;

        public UrlHistoryWrapperClass()
        {
            urlHistory = new UrlHistoryClass();
            // The cast queries the created COM object for the interface, so obj and urlHistory
            // refer to the same underlying object.
            obj = ((IUrlHistoryStg2)urlHistory);
        }
        public void Dispose()
        {
            // Releases the reference held through obj. The wrapper must not be used afterwards,
            // because obj still refers to the released object.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj);
            urlHistory = null;
        }
        public void AddHistoryEntry(string pocsUrl, string pocsTitle, ADDURL_FLAG dwFlags)
        {
            obj.AddUrl(pocsUrl, pocsTitle, dwFlags);
        }
        public STATURLEnumerator GetEnumerator()
        {
            // Each call starts a fresh enumeration from the store's EnumUrls.
            return new STATURLEnumerator((IEnumSTATURL)obj.EnumUrls);
        }
        public class STATURLEnumerator
        {
            IEnumSTATURL enumerator;
            Int32 fetched;

            public STATURLEnumerator(IEnumSTATURL t_enumerator)
            {
                enumerator = t_enumerator;
            }
            /// <summary>
            /// Asks for one entry per call and reads the count actually returned, where zero means
            /// the enumeration is exhausted and a GetNext loop stops. url is overwritten in place
            /// on every call.
            /// </summary>
            public bool GetNext(ref STATURL url)
            {
                enumerator.Next(1, ref url, out fetched);
                if (fetched == 0)
                    return false;
                return true;
            }
            public void Reset()
            {
                enumerator.Reset();
            }
            public void SetFilter(string poszFilter, STATURLFLAGS dwFlags)
            {
                enumerator.SetFilter(poszFilter, dwFlags);
            }
        }
    }

    public abstract class URL_Helper
    {
        /// <summary>
        /// A private constructor on an abstract class leaves only the static members usable.
        /// </summary>
        private URL_Helper()
        {
        }

        public static List<string> GetGoogleGroupUrlHistory()
        {
            List<string> url_list = new List<string>();

            UrlHistoryWrapperClass wrapper = new UrlHistoryWrapperClass();
            UrlHistoryWrapperClass.STATURLEnumerator enumerator = wrapper.GetEnumerator();
            enumerator.Reset();
            STATURL url = default(STATURL);

            // Entries with a null or empty URL are skipped, and matching entries are kept in
            // enumeration order with duplicates included.
            while (enumerator.GetNext(ref url) == true)
            {
                if (string.IsNullOrEmpty(url.URL) == false)
                {
                    // StartsWith with a plain string argument is case-sensitive and uses
                    // current-culture rules. The two prefixes are tried in turn, so an entry is
                    // added at most once.
                    if (url.URL.StartsWith("http://grasshopper3d.googlegroups.com") == true)
                    {
                        url_list.Add(url.URL);
                    }
                    else if (url.URL.StartsWith("http://groups.google.com/group/grasshopper3d") == true)
                    {
                        url_list.Add(url.URL);
                    }
                }
            }
            return url_list;
        }
        public static void AddUrlToHistory(string sUrl, string sTitle)
        {
            UrlHistoryWrapperClass wrapper = new UrlHistoryWrapperClass();
            // Flag value 0 asks for the URL to go into both history and cache.
            wrapper.AddHistoryEntry(sUrl, sTitle, ADDURL_FLAG.ADDURL_ADDTOHISTORYANDCACHE);
        }
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct UUID
    {
        public System.Int32 Data1;
        public System.Int16 Data2;
        public System.Int16 Data3;
        public byte[] Data4;
    }
    public enum ADDURL_FLAG : uint
    {
        /// <summary>
        /// This value is zero, so no bit test can detect it, and it amounts to ADDURL_ADDTOCACHE
        /// not being set.
        /// </summary>
        ADDURL_ADDTOHISTORYANDCACHE = 0x00000000,
        ADDURL_ADDTOCACHE = 0x00000001
    }
    public enum STATURLFLAGS : uint
    {
        STATURLFLAG_ISCACHED = 0x00000001,
        STATURLFLAG_ISTOPLEVEL = 0x00000002
    }
    public enum STATURL_QUERYFLAGS : uint
    {
        /// <summary>
        /// These query flags sit in the upper 16 bits, from 0x00010000 upward, so they do not
        /// overlap the low-word STATURLFLAGS bits.
        /// </summary>
        STATURL_QUERYFLAG_ISCACHED = 0x00010000,
        STATURL_QUERYFLAG_NOURL = 0x00020000,
        STATURL_QUERYFLAG_NOTITLE = 0x00040000,
        STATURL_QUERYFLAG_TOPLEVEL = 0x00080000
    }
}
