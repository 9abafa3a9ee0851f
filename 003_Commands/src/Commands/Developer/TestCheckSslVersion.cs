/*
 * Fetches a JSON answer from CheckAddress with an HttpClient that the user picks, then prints the
 * TLS version the server reports and the SslProtocols value of the client's handler. The choice is
 * the built-in client from TelteRa.Network.Proxy, a handler pinned to one TLS version, or a
 * default handler. Request errors are printed with their whole inner-exception chain.
 */
using System;
using System.Net.Http;
using System.Reflection;
using System.Security.Authentication;
using System.Text.Json;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestCheckSslVersion : Command
  {
    public override string EnglishName => "TestCheckSslProtocol";

    /// <summary>The address of the TLS check (a howsmyssl-style JSON answer); a setting, pointed at this machine here.</summary>
    public static string CheckAddress { get; set; } = "https://localhost/a/check";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetOption();
      go.SetCommandPrompt("Choose option");
      int idx_builtin = go.AddOption("BuiltIn");
      // The index of "Default" is not kept, so choosing it matches none of the comparisons below
      // and ends in the plain HttpClientHandler branch.
      go.AddOption("Default");
      int idx_tls1 = go.AddOption("Tls");
      int idx_tls11 = go.AddOption("Tls11");
      int idx_tls12 = go.AddOption("Tls12");
      int idx_tls13 = go.AddOption("Tls13");

      // Scripted runs never prompt, so they always use the built-in client.
      int? dataConnection = idx_builtin;
      if (mode == RunMode.Interactive)
      {
        go.Get();
        // If no option is chosen, Option() is null, dataConnection becomes null, and the default
        // handler is used.
        dataConnection = go.Option()?.Index;
      }

      HttpClient client =
        (dataConnection == idx_builtin) ? TelteRa.Network.Proxy.CreateHttpClient() :
        (dataConnection == idx_tls1) ? new HttpClient(new HttpClientHandler() { SslProtocols = SslProtocols.Tls }) :
        (dataConnection == idx_tls11) ? new HttpClient(new HttpClientHandler() { SslProtocols = SslProtocols.Tls11 }) :
        (dataConnection == idx_tls12) ? new HttpClient(new HttpClientHandler() { SslProtocols = SslProtocols.Tls12 }) :
        (dataConnection == idx_tls13) ? new HttpClient(new HttpClientHandler() { SslProtocols = SslProtocols.Tls13 }) :
        new HttpClient(new HttpClientHandler());

      string jsonStr;
      try
      {
        // Reading Result blocks until the response arrives, and a failure surfaces as an
        // AggregateException, so the real cause sits in the inner exceptions.
        jsonStr = client.GetStringAsync(CheckAddress).Result;
      }
      catch (Exception ex)
      {
        RhinoApp.WriteLine("ERROR: " + ex.Message);
        // Each nested cause is printed on its own "> " line, down to the innermost one.
        while (ex.InnerException != null)
        {
          ex = ex.InnerException;
          RhinoApp.WriteLine("> " + ex.Message);
        }
        return Result.Failure;
      }

      // GetProperty throws if the answer has no "tls_version" field; only the request itself is
      // inside the try block.
      JsonElement json = JsonDocument.Parse(jsonStr).RootElement;
      RhinoApp.WriteLine($"TLS Version (server):   {json.GetProperty("tls_version")}");

      // HttpClient has no public getter for its handler, so the private "_handler" field of
      // HttpMessageInvoker is read by reflection. If that field is not found, or it holds a
      // handler of another type, the client version is printed as unknown.
      if (typeof(HttpMessageInvoker).GetField("_handler", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(client) is HttpClientHandler handler)
      {
        RhinoApp.WriteLine($"TLS Version (client):   {handler.SslProtocols}");
      }
      else
      {
        RhinoApp.WriteLine("TLS Version (client):   unknown");
      }
      return Result.Success;
    }
  }
}
