/*
 * Lazily loads the product-utilities assembly that sits in the same folder as this assembly and
 * caches its Util type. The 64-bit or 32-bit DLL is picked from the process pointer size, and
 * loading happens only while the cached type is still null.
 */
using System.IO;
using System.Reflection;
using Rhino.Runtime;
using ZooCommon;

namespace ValidationClient.UI
{
  static class LicenseUtil
  {
    static System.Type m_products_util;
    static System.Type util
    {
      get
      {
        if (null == m_products_util)
        {
          string plugin_path = Assembly.GetExecutingAssembly().Location;
          plugin_path = Path.GetDirectoryName(plugin_path);
          string dll_path = "";
          // IntPtr.Size is 8 in a 64-bit process, and the loaded DLL has to match the process
          // bitness.
          if (8 == System.IntPtr.Size)
          {
            dll_path = Path.Combine(plugin_path, "TelteRaProductsUtil64.dll");
          }
          else
          {
            dll_path = Path.Combine(plugin_path, "TelteRaProductsUtil32.dll");
          }
          Assembly assembly = HostUtils.LoadAssemblyFrom(dll_path);
          // GetType returns null when the type name is not found, which leaves the cache empty, so
          // the load is tried again on the next access.
          m_products_util = assembly.GetType("TelteRaProductsUtil.Util");
        }
        return m_products_util;
      }
    }
  }
}
