/*
 * Provides read-only storage backed by an HTTP or HTTPS address. Loading sends a GET with headers
 * that identify the host, then wraps the response bytes as StorageData; any store throws
 * ReadOnlyStorageException. Both load paths first check that the web is reachable, and the
 * blocking path runs the async request to completion through SendRequest. Failures while fetching
 * reach callers as StorageException.
 */
using System;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;

using Rhino.Runtime.Code.Platform;

namespace Rhino.Runtime.Code.Storage.Remote
{
  public class HttpStorage : Storage
  {
    public static string[] HttpSchemes { get; } = new string[] { "http", "https" };

    public Host Host { get; }
    /// <summary>
    /// Stays MinValue until a blocking LoadData succeeds. GetLastWrite returns it, so it is the UTC
    /// fetch time, not a server modification time. LoadDataAsync does not set it.
    /// </summary>
    protected DateTime m_lastTouch = DateTime.MinValue;

    public HttpStorage(Host host, Uri uri) : base(uri)
    {
      // The scheme check ignores case, so HTTPS passes and ftp throws before Host or IsReadOnly is
      // set.
      if (!HttpSchemes.Any(s => uri.Scheme.Equals(s, StringComparison.OrdinalIgnoreCase)))
        throw new Exception("Uri is not of HTTP scheme");

      Host = host;
      IsReadOnly = true;
    }

    public override DateTime GetLastWrite()
    {
      return m_lastTouch;
    }

    protected override StorageData LoadData()
    {
      if (!RhinoCode.IsWebAccessible()) throw new StorageException($"Error fetching {Uri}");

      try
      {
        // Blocks on the body read. A non-success status has already thrown inside
        // SendRequestAsync, and the catch below wraps it.
        byte[] bytes = SendRequest(Host, HttpMethod.Get, Uri).Content.ReadAsByteArrayAsync().Result;
        m_lastTouch = DateTime.UtcNow;
        return new StorageData(bytes);
      }
      catch (Exception err)
      {
        throw new StorageException($"Error fetching {Uri}", err);
      }
    }

    protected override void StoreData(StorageData data)
    {
      throw new ReadOnlyStorageException();
    }

    protected override async Task<StorageData> LoadDataAsync()
    {
      if (!await RhinoCode.IsWebAccessibleAsync().ConfigureAwait(false)) throw new StorageException($"Error fetching {Uri}");

      try
      {
        HttpResponseMessage response = await SendRequestAsync(Host, HttpMethod.Get, Uri);
        return new StorageData(response.Content.ReadAsByteArrayAsync().Result);
      }
      catch (Exception err)
      {
        throw new StorageException($"Error fetching {Uri}", err);
      }
    }

    protected override Task StoreDataAsync(StorageData data)
    {
      throw new ReadOnlyStorageException();
    }

    protected static HttpResponseMessage SendRequest(Host host, HttpMethod method, Uri uri)
    {
      return TaskExtensions.RunSync(() => SendRequestAsync(host, method, uri));
    }

    /// <summary>
    /// Each call builds and disposes its own HttpClient and request. EnsureSuccessStatusCode throws
    /// for any status outside 200-299, such as 404, and the load methods turn that into
    /// StorageException.
    /// </summary>
    protected static async Task<HttpResponseMessage> SendRequestAsync(Host host, HttpMethod method, Uri uri)
    {
      using (HttpClient client = new HttpClient())
      {
        using (HttpRequestMessage request = new HttpRequestMessage(method, uri))
        {
          ConfigureRequest(request, host);
          return (await client.SendAsync(request)).EnsureSuccessStatusCode();
        }
      }
    }

    protected static void ConfigureRequest(HttpRequestMessage request, Host host)
    {
      // Puts the host's Name and Version into the User-Agent, and the Accept header allows any
      // media type.
      request.Headers.Add("User-Agent", $"{host.Name} / {host.Version} rhinocodeplatform.rhino3d");
      request.Headers.Add("Accept", "*/*");
		}
  }
}
