using System;
using System.Net.Http;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Authentication;
using System.Text;

namespace ValidationClient
{
  /// <summary>
  /// A classification of why a connection attempt failed.
  /// </summary>
  public enum NetworkFault
  {
    None,
    Timeout,
    Proxy,
    Unreachable,
    ServerResponse
  }

  /// <summary>
  /// Describes why a connection attempt failed in a way the user can act on,
  /// along with the raw technical details for diagnostics.
  /// </summary>
  public class NetworkFailure
  {
    /// <summary>
    /// Returns a new instance each time, so callers can change Message without touching other
    /// results.
    /// </summary>
    public static NetworkFailure None => new NetworkFailure { Fault = NetworkFault.None };

    public NetworkFault Fault { get; set; }

    /// <summary>
    /// A template that may present to the user. 
    /// This covers network events that are not recognized guaranteeing every issue has some message.
    /// </summary>
    public string Message { get; set; }

    /// <summary>
    /// The full technical detail, such as exception types, messages and stack traces.
    /// </summary>
    public string Details { get; set; }

    /// <summary>
    /// True when the failure is a timeout, a proxy problem or an unreachable server
    /// rather than an answer from the server.
    /// </summary>
    public bool IsConnectivityFault => Fault == NetworkFault.Timeout || Fault == NetworkFault.Unreachable || Fault == NetworkFault.Proxy;

    /// <summary>
    /// Classifies an exception raised while talking to the licensing endpoints.
    /// </summary>
    public static NetworkFailure FromException(Exception e)
    {
      if (e == null)
        return None;

      var failure = new NetworkFailure { Details = Describe(e) };

      // HttpClient signals its timeout through OperationCanceledException, so this is treated as a
      // timeout.
      if (e is OperationCanceledException)
      {
        failure.Fault = NetworkFault.Timeout;
        failure.Message = Rhino.UI.Localization.LocalizeString("The connection timed out.", 601);
        return failure;
      }

      if (e is System.Net.WebException web)
        switch (web.Status)
        {
          case System.Net.WebExceptionStatus.Timeout:
            failure.Fault = NetworkFault.Timeout;
            failure.Message = Rhino.UI.Localization.LocalizeString("The connection timed out.", 609);
            return failure;
          case System.Net.WebExceptionStatus.ProxyNameResolutionFailure:
            failure.Fault = NetworkFault.Proxy;
            failure.Message = Rhino.UI.Localization.LocalizeString("Your proxy server could not be found.", 610);
            return failure;
          // A 407 means the proxy wants credentials; any other protocol error is a real server
          // answer and keeps the raw message.
          case System.Net.WebExceptionStatus.ProtocolError:
            if (web.Response is System.Net.HttpWebResponse response && response.StatusCode == System.Net.HttpStatusCode.ProxyAuthenticationRequired)
            {
              failure.Fault = NetworkFault.Proxy;
              failure.Message = Rhino.UI.Localization.LocalizeString("Your proxy server requires a user name and password.", 611);
              return failure;
            }
            failure.Fault = NetworkFault.ServerResponse;
            failure.Message = web.Message;
            return failure;
          // Every other WebException status, such as a failed name lookup or a refused connection,
          // is reported as unreachable.
          default:
            failure.Fault = NetworkFault.Unreachable;
            failure.Message = Rhino.UI.Localization.LocalizeString("The server could not be reached.", 612);
            return failure;
        }

      if (e is HttpRequestException || e is SocketException || e is AuthenticationException)
      {
        failure.Fault = NetworkFault.Unreachable;
        failure.Message = Rhino.UI.Localization.LocalizeString("The server could not be reached.", 613);
        return failure;
      }

      failure.Fault = NetworkFault.ServerResponse;
      failure.Message = e.Message;
      return failure;
    }

    /// <summary>
    /// Flattens an exception and its inner exceptions into readable text.
    /// </summary>
    private static string Describe(Exception e)
    {
      var builder = new StringBuilder();
      var current = e;
      // Stops after 8 levels so a long inner-exception chain cannot make the text too big; only
      // the outermost stack trace is added.
      for (int depth = 0; current != null && depth < 8; depth++, current = current.InnerException)
        builder.AppendLine($"{current.GetType().FullName}: {current.Message}");
      if (!string.IsNullOrEmpty(e.StackTrace))
      {
        builder.AppendLine();
        builder.AppendLine(e.StackTrace);
      }
      return builder.ToString();
    }

  }
}
