/*
 * Gathers helpers for the Cloud Zoo client: Guids hashed from data, a description of this computer
 * built from those Guids and the environment, an Accept-Language value, and a loop that runs an
 * async action at a fixed interval until cancelled. GetCurrentDevice uses GenerateGuidFromData, so
 * the same machine and user always give the same ids.
 */
using System;
using System.Globalization;
using System.Net.Http.Headers;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace TelteRa.CloudZoo
{
  internal static class Utilities
  {
    /// <summary>A Guid made from the data's hash: the same data always gives the same Guid.</summary>
    public static Guid GenerateGuidFromData(byte[] data)
    {
      // MD5 gives 16 bytes, the exact size the Guid constructor takes.
      using (var md5 = MD5.Create())
        return new Guid(md5.ComputeHash(data));
    }

    /// <summary>This computer, as the server is told about it.</summary>
    public static Device GetCurrentDevice()
    {
      var entry = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
      // Id hashes the machine name alone and UserDeviceId the machine and user, so two users of
      // one computer share Id but not UserDeviceId.
      return new Device
      {
        Id = GenerateGuidFromData(Encoding.UTF8.GetBytes(Environment.MachineName)),
        UserDeviceId = GenerateGuidFromData(Encoding.UTF8.GetBytes(Environment.MachineName + "/" + Environment.UserName)),
        Name = Environment.MachineName,
        LanguageId = CultureInfo.CurrentUICulture.Name,
        Platform = Environment.OSVersion.Platform,
        OSInstallationType = Environment.Is64BitOperatingSystem ? "64-bit" : "32-bit",
        OSName = Environment.OSVersion.Platform.ToString(),
        OSVersion = Environment.OSVersion.VersionString,
        TopLevelExecutable = entry.GetName().Name,
        TopLevelExecutableVersion = entry.GetName().Version,
        ProcessorCount = Environment.ProcessorCount,
      };
    }

    public static StringWithQualityHeaderValue AcceptLanguageHeader()
    {
      var name = CultureInfo.CurrentUICulture.Name;
      // The invariant culture's name is empty, so en-US is sent then.
      return new StringWithQualityHeaderValue(string.IsNullOrEmpty(name) ? "en-US" : name);
    }

    /// <summary>Runs the action, then again every interval, until cancelled.</summary>
    public static async Task TimerAsync(CancellationToken cancelToken, TimeSpan interval, Func<Task> action)
    {
      while (!cancelToken.IsCancellationRequested)
      {
        // The action runs before the first wait; an exception from it ends the loop and reaches
        // the caller.
        await action().ConfigureAwait(false);
        try { await Task.Delay(interval, cancelToken).ConfigureAwait(false); }
        catch (OperationCanceledException) { return; }
      }
    }
  }
}
