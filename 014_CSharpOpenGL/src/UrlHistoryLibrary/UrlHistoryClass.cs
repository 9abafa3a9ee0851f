using System.Runtime.InteropServices;

namespace UrlHistoryLibrary
{
    /// <summary>
    /// The browser's URL history object (CLSID_CUrlHistory). Creating it needs COM; where there is
    /// none, the constructor throws and the callers get that exception.
    /// </summary>
    [ComImport, Guid("3C374A40-BAE4-11CF-BF7D-00AA006946EE")]
    public class UrlHistoryClass
    {
    }
}
