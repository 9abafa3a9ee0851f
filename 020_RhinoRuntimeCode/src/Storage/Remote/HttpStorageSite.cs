/*
 * Serves as the base for web storage sites. A site claims an absolute URI whose scheme is in its
 * scheme list (http and https by default). A URI counts as existing only when its scheme matches
 * and RhinoCode reports the address as web-connected.
 */
using System;
using System.Linq;

using Rhino.Runtime.Code.Platform;

namespace Rhino.Runtime.Code.Storage.Remote
{
  public abstract class HttpStorageSite : StorageSite<HttpStorage>
  {
    public Host Host { get; }

    protected HttpStorageSite(Host host) : base("http", "https")
    {
      Host = host;
    }

    protected HttpStorageSite(Host host, params string[] schemes) : base(schemes)
    {
      Host = host;
    }

    public override bool IsBaseOf(Uri uri, out Uri baseUri)
    {
      baseUri = null;
      // IsAbsoluteUri is checked first because Scheme cannot be read on a relative URI.
      if (uri.IsAbsoluteUri && Schemes.Contains(uri.Scheme))
      {
        baseUri = uri.GetTopMostUri();
        return true;
      }
      return false;
    }

    public override bool Exists(Uri uri)
    {
      return Schemes.Contains(uri.Scheme) && RhinoCode.IsWebConnected(uri.ToString());
    }
  }
}
