using System.Collections.Specialized;
using System.Linq;
using System.Web;

namespace TelteRa.CloudZoo.Extensions
{
  internal static class NameValueCollectionExtensions
  {
    /// <summary>"a=1&b=2&b=3", keys and values URL-encoded; a key with several values repeats.</summary>
    public static string ToQueryString(this NameValueCollection collection)
    {
      return string.Join("&", collection.AllKeys.SelectMany(key => collection.GetValues(key) ?? new string[0],
        (key, value) => HttpUtility.UrlEncode(key) + "=" + HttpUtility.UrlEncode(value)));
    }
  }
}
