using Mono.Cecil.Rocks;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Logging;
using Rhino.Runtime.Code.Metadata;
using Rhino.Runtime.Code.Model;
using Rhino.Runtime.Code.Packages;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// Process-wide entry point. All folders, registries, the logger and the cached system info are
  /// static and shared by every caller.
  /// </summary>
  public static class RhinoCode
  {
    #region Fields

    /// <summary>
    /// The base URI.
    /// </summary>
    public static Uri Base { get; } = new Uri("rhinocode:///");

    /// <summary>
    /// The root directory of RhinoCode.
    /// </summary>
    private static string? s_rootDir = default;

    /// <summary>
    /// The user profile directory.
    /// </summary>
    public static string UserProfile { get; } = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);

    /// <summary>
    /// The default root directory.
    /// </summary>
    public static string DefaultDirectory { get; } =
      GetTargetOS() is TargetOS.iOS ?
      Path.Combine(UserProfile, "Library", "Application Support", "rhinocode") :
      Path.Combine(UserProfile, ".rhinocode");

    #endregion

    #region Properties

    /// <summary>
    /// Gets the root directory for RhinoCode, defaulting to <see cref="DefaultDirectory"/>.
    /// </summary>
    public static string Directory
    {
      get => s_rootDir ?? DefaultDirectory;
      private set => s_rootDir = value;
    }

    /// <summary>
    /// Sets the root directory for RhinoCode.
    /// </summary>
    public static void SetDirectory(string path)
    {
      if (string.IsNullOrWhiteSpace(path))
      {
        throw new ArgumentException("Path can not be null or empty", nameof(path));
      }

      Directory = path;

      (Logger as IDisposableLogger)?.Dispose();
      // Set the root first, so LogsDirectory resolves under the new path. Any logger set through
      // the Logger setter is replaced as well. Neither the root nor the logs folder is created
      // here.
      Logger = new Logger(LogsDirectory);
    }

    /// <summary>
    /// Purges artifacts of RhinoCode asynchronously.
    /// </summary>
    public static Task RunPurgeAsync()
    {
      // Run on a background thread
      return Task.Run(() =>
      {
        // Logs are purged before the stage. If the log purge throws, the stage is not purged and
        // the task faults.
        Logger.Purge();
        Stage.Purge();
      });
    }

    /// <summary>
    /// Purges artifacts of RhinoCode asynchronously.
    /// </summary>
    public static Task RunPurgeAsync(TimeSpan before)
    {
      // Run on a background thread
      return Task.Run(() =>
      {
        Logger.Purge(before);
        Stage.Purge(before);
      });
    }

    /// <summary>
    /// Gets the default directory for logs.
    /// </summary>
    public static string LogsDirectory => Path.Combine(Directory, "logs");

    #region System Info Helpers

    /// <summary>
    /// Gets the target architecture (x64, Arm64, etc).
    /// </summary>
    public static TargetArchitecture TargetArchitecture
    {
      get
      {
        var arch = RuntimeInformation.ProcessArchitecture;
        // 32-bit Arm is reported as Arm64. Every other architecture, including x86, is reported as
        // X64.
        return
          arch is Architecture.Arm or Architecture.Arm64 ?
          TargetArchitecture.Arm64 :
          TargetArchitecture.X64;
      }
    }

    private static int s_targetOS = -1;

    /// <summary>
    /// Gets the target OS (macOS, Windows, Linux, etc).
    /// </summary>
    public static TargetOS TargetOS
    {
      get
      {
        // A concurrent first read may run the lookup twice. Both runs return the same value, so
        // the cached result does not change.
        if (s_targetOS < 0)
        {
          // Call GetTargetOS here rather than reading TargetOS. The field initializers run in text
          // order, and s_targetOS is set to -1 only after DefaultDirectory is built. The property
          // would see 0, skip the lookup and return TargetOS value 0.
          s_targetOS = (int) GetTargetOS();
        }

        return (TargetOS) s_targetOS;
      }
    }

    private static int s_targetRuntime = -1;

    /// <summary>
    /// Gets the target runtime (CoreCLR, NETCLR, etc).
    /// </summary>
    public static TargetRuntime TargetRuntime
    {
      get
      {
        if (s_targetRuntime < 0)
        {
          s_targetRuntime = (int) GetTargetRuntime();
        }

        return (TargetRuntime) s_targetRuntime;
      }
    }

    /// <summary>
    /// Gets a target framework based on the environment (e.g. .NET 4.8 on .NET CLR, .NET 8.0 on .NET Core).
    /// </summary>
    public static TargetFramework GetPreferredTargetFramework()
    {
      if (TargetRuntime is TargetRuntime.NETCLR)
      {
        return TargetFramework.LatestNETFramework;
      }
      else
      {
        return PreferredNETCoreFramework;
      }
    }

    /// <summary>
    /// The preferred .NET Core framework version (e.g. .NET 8.0.17 if running on .NET 8.0.17).
    /// </summary>
    public static TargetFramework PreferredNETCoreFramework { get; set; } =
      TargetFramework.NETCore(Environment.Version.Major, Environment.Version.Minor, Environment.Version.Build);

    /// <summary>
    /// Gets the current target framework based on the environment (e.g. .NET 4.8 on .NET CLR, .NET 8.0.17 on .NET Core).
    /// </summary>
    public static TargetFramework GetTargetRuntimeFramework()
    {
      // Unlike GetPreferredTargetFramework, this always uses the live runtime version and ignores
      // PreferredNETCoreFramework.
      if (TargetRuntime is TargetRuntime.NETCLR)
      {
        return TargetFramework.LatestNETFramework;
      }
      else
      {
        var v = Environment.Version;
        return TargetFramework.NETCore(v.Major, v.Minor, v.Build);
      }
    }

    private static TargetOS GetTargetOS()
    {
      if (RuntimeInformation.IsOSPlatform(OSPlatform.OSX))
      {
        return TargetOS.macOS;
      }
      else if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
      {
        return TargetOS.Windows;
      }
      else if (RuntimeInformation.IsOSPlatform(OSPlatform.Linux))
      {
        return TargetOS.Linux;
      }
      else if (RuntimeInformation.IsOSPlatform(OSPlatform.Create("IOS")))
      {
        return TargetOS.iOS;
      }

      // Any platform not matched above is reported as Unix.
      return TargetOS.Unix;
    }

    private static TargetRuntime GetTargetRuntime()
    {
      // .NET 5 and later report a major version of 5 or more. .NET Framework reports 4 and .NET
      // Core 3.x reports 3, so the description string tells those two apart.
      if (Environment.Version.Major >= 5)
      {
        return TargetRuntime.NETCoreCLR;
      }

      var desc = RuntimeInformation.FrameworkDescription;
      if (desc.StartsWith(".NET Core", StringComparison.OrdinalIgnoreCase))
      {
        return TargetRuntime.NETCoreCLR;
      }

      return TargetRuntime.NETCLR;
    }

    #endregion

    #region Process Helpers

    /// <summary>
    /// Runs a process asynchronously.
    /// </summary>
    public static async Task<ProcessResult> RunProcessAsync(
      string filename,
      string args,
      CancellationToken token,
      Action<ProcessStartInfo>? processConfigurator = default
    )
    {
      var stderr = string.Empty;
      var stdout = string.Empty;

      // Handle subprocesses where the total output of the process is finite.
      var result = (await RunProcessAsync(filename, args, token, outputReceivedHandler: (s, e) =>
      {
        stdout += e.Data + Environment.NewLine;

        if (string.IsNullOrWhiteSpace(e.Data))
        {
          return;
        }

        Logger.Info(e.Data);
      }, errorReceivedHandler: (s, e) =>
      {
        stderr += e.Data + Environment.NewLine;

        if (string.IsNullOrWhiteSpace(e.Data))
        {
          return;
        }

        Logger.Error(e.Data);
      }, processConfigurator));

      // If the configurator turned off redirection or enabled shell execute, no handler was
      // attached. Both strings then stay empty.
      return new ProcessResult(result.ExitCode, stdout, stderr);
    }

    /// <summary>
    /// Runs a process asynchronously.
    /// </summary>
    public static async Task<ProcessResult> RunProcessAsync(
      string filename,
      string args,
      CancellationToken token,
      DataReceivedEventHandler outputReceivedHandler,
      DataReceivedEventHandler errorReceivedHandler,
      Action<ProcessStartInfo>? processConfigurator = default
    )
    {
      var process = PrepareProcess(filename, args, processConfigurator);

      Logger.Info($"Running async process: {filename} {args}");

      var info = process.StartInfo;
      // Handlers are attached only when both streams are redirected and the shell is not used.
      // Otherwise output goes wherever the configurator sent it.
      if (!info.UseShellExecute && info.RedirectStandardOutput && info.RedirectStandardError)
      {
        process.OutputDataReceived += outputReceivedHandler;
        process.ErrorDataReceived += errorReceivedHandler;

        process.Start();
        process.BeginOutputReadLine();
        process.BeginErrorReadLine();
      }
      else
      {
        process.Start();
      }

      // This registers after Start. A token that is already cancelled runs the callback at once
      // and kills the process just started.
      token.Register(() =>
      {
        // Kill the process blindly. HasExited must be explicitly checked
        // as it throws if the process hasn't been started yet.
        try { if (!process.HasExited) { process.Kill(); } }
        catch (Exception e)
        {
          Logger.Error($"Failed to kill process | {e}");
        }
      });

      // The token only stops this task if it fires before WaitForExit starts; the await then
      // throws OperationCanceledException. Once waiting, cancellation works through the kill
      // callback, which ends the wait. The parameterless WaitForExit also waits for the async
      // output events to drain.
      await Task.Run(() => process.WaitForExit(), token);

      // Only positive exit codes are logged. Zero and negative codes are returned without a log
      // entry.
      if (process.ExitCode > 0)
      {
        Logger.Error($"Process exited with code {process.ExitCode}");
      }

      return new ProcessResult(process.ExitCode);
    }

    /// <summary>
    /// Runs a process.
    /// </summary>
    public static ProcessResult RunProcess(
      string filename,
      string args,
      CancellationToken token,
      Action<ProcessStartInfo>? processConfigurator = default
    )
    {
      var process = PrepareProcess(filename, args, processConfigurator);

      Logger.Info($"Running process: {filename} {args}");

      var output = string.Empty;
      var error = string.Empty;

      var info = process.StartInfo;
      var usingSTD = info.UseShellExecute is false && info.RedirectStandardOutput && info.RedirectStandardError;

      token.Register(() =>
      {
        // Kill the process blindly. HasExited must be explicitly checked
        // as it throws if the process hasn't been started yet.
        try { if (!process.HasExited) { process.Kill(); } }
        catch (Exception) { }
      });

      if (usingSTD)
      {
        // Lines from stderr are joined with no separator. Multi-line errors come back as one
        // run-on string.
        process.ErrorDataReceived += (sender, e) =>
        {
          error += e.Data;
        };

        process.Start();
        // Stderr is drained on another thread while stdout is read here. Without that, a child
        // that fills one pipe could block while this thread waits on the other.
        process.BeginErrorReadLine();

        // Synchronously read the standard output
        output = process.StandardOutput.ReadToEnd();
      }
      else
      {
        process.Start();
      }

      // Blocks till process is finished, may not terminate until stdout and stderr are finished reading!
      process.WaitForExit();

      if (process.ExitCode > 0)
      {
        Logger.Error($"Process exited with code {process.ExitCode}");
      }

      return new ProcessResult(process.ExitCode, output, error);
    }

    /// <summary>
    /// Runs a process.
    /// </summary>
    public static ProcessResult RunProcess(
      string filename,
      string args,
      CancellationToken token,
      DataReceivedEventHandler outputReceivedHandler,
      DataReceivedEventHandler errorReceivedHandler,
      Action<ProcessStartInfo>? processConfigurator = default
    )
    {
      var process = PrepareProcess(filename, args, processConfigurator);

      Logger.Info($"Running process: {filename} {args}");

      token.Register(() =>
      {
        // Kill the process blindly. HasExited must be explicitly checked
        // as it throws if the process hasn't been started yet.
        try { if (!process.HasExited) { process.Kill(); } }
        catch (Exception) { }
      });

      process.OutputDataReceived += outputReceivedHandler;
      process.ErrorDataReceived += errorReceivedHandler;

      // This overload does not check the start info. A configurator that turns off redirection
      // makes BeginOutputReadLine throw after the process has started.
      process.Start();
      process.BeginOutputReadLine();
      process.BeginErrorReadLine();

      // Blocks till process is finished, may not terminate until stdout and stderr are finished reading!
      process.WaitForExit();

      if (process.ExitCode > 0)
      {
        Logger.Error($"Process exited with code {process.ExitCode}");
      }

      return new ProcessResult(process.ExitCode);
    }


    /// <summary>
    /// Runs a process.
    /// </summary>
    public static ProcessResult RunProcess(
      string filename,
      string args,
      CancellationToken token,
      Action<string> outputLineReceivedHandler,
      DataReceivedEventHandler errorReceivedHandler,
      Action<ProcessStartInfo>? processConfigurator = default
    )
    {
      var process = PrepareProcess(filename, args, processConfigurator);

      Logger.Info($"Running process: {filename} {args}");

      token.Register(() =>
      {
        // Kill the process blindly. HasExited must be explicitly checked
        // as it throws if the process hasn't been started yet.
        try { if (!process.HasExited) { process.Kill(); } }
        catch (Exception) { }
      });

      process.ErrorDataReceived += errorReceivedHandler;

      // Stdout and stderr must stay redirected and shell execute must stay off. Otherwise
      // StandardOutput or BeginErrorReadLine throws once the process is running.
      process.Start();
      process.BeginErrorReadLine();

      // Read the lines of stdout synchronously
      using (var reader = process.StandardOutput)
      {
        string? line;
        // The handler runs on this thread, once per line and in order. The loop ends only when the
        // child closes its stdout.
        while ((line = reader.ReadLine()) is not null)
        {
          outputLineReceivedHandler.Invoke(line);
        }
      }

      // Blocks till process is finished, may not terminate until stderr are finished reading!
      process.WaitForExit();

      if (process.ExitCode > 0)
      {
        Logger.Error($"Process exited with code {process.ExitCode}");
      }

      return new ProcessResult(process.ExitCode);
    }

    /// <summary>
    /// Runs a background process. 
    /// Calller is responsible for disposing the process when done.
    /// </summary>
    public static Process RunBackgroundProcess(
      string filename,
      string args,
      Action<ProcessStartInfo>? processConfigurator = default
    )
    {
      // Non-blank stdout lines are logged as info and non-blank stderr lines as errors. The caller
      // owns the returned process and must dispose it.
      return RunBackgroundProcess(
        filename,
        args,
        (s, e) =>
        {
          if (string.IsNullOrWhiteSpace(e.Data))
          {
            return;
          }

          Logger.Info(e.Data);
        },
        (s, e) =>
        {
          if (string.IsNullOrWhiteSpace(e.Data))
          {
            return;
          }

          Logger.Error(e.Data);
        },
        processConfigurator);
    }

    /// <summary>
    /// Runs a background process. 
    /// Calller is responsible for disposing the process when done.
    /// </summary>
    public static Process RunBackgroundProcess(
      string filename,
      string args,
      DataReceivedEventHandler outputReceivedHandler,
      DataReceivedEventHandler errorReceivedHandler,
      Action<ProcessStartInfo>? processConfigurator = default
    )
    {
      var process = PrepareProcess(filename, args, processConfigurator);

      Logger.Info($"Running background process: {filename} {args}");

      var info = process.StartInfo;
      if (!info.UseShellExecute && info.RedirectStandardOutput && info.RedirectStandardError)
      {
        process.OutputDataReceived += outputReceivedHandler;
        process.ErrorDataReceived += errorReceivedHandler;

        process.Start();
        process.BeginOutputReadLine();
        process.BeginErrorReadLine();
      }
      else
      {
        process.Start();
      }

      // The process is returned already started. No cancellation is wired up, so stopping it is
      // the caller's job.
      return process;
    }

    private static Process PrepareProcess(
      string filename,
      string args,
      Action<ProcessStartInfo>? processConfigurator = default
    )
    {
      // On iOS this throws before any process object is created.
      ThrowIfSubprocessNotSupported();

      var info = new ProcessStartInfo
      {
        FileName = filename,
        Arguments = args,
        CreateNoWindow = true,
        WindowStyle = ProcessWindowStyle.Hidden,
        UseShellExecute = false,
        RedirectStandardInput = false,
        RedirectStandardOutput = true,
        RedirectStandardError = true
      };

      // Configure the process
      processConfigurator?.Invoke(info);

      return new Process { StartInfo = info };
    }

    private static void ThrowIfSubprocessNotSupported()
    {
      if (TargetOS == TargetOS.iOS)
      {
        throw new PlatformNotSupportedException($"Subprocesses are not supported on {TargetOS}");
      }
    }

    #endregion

    #region Web Helpers

    private const string CONNECTION_TEST_URL = "https://www.google.com";
    private const int CONNECTION_TEST_TIMEOUT_MS = 1000;

    private const string RHINOCODE_BLOCK_INTERNET_ENV_VAR = "RHINOCODE_BLOCK_INTERNET";

    /// <summary>
    /// Gets whether this instance of RhinoCode can access the internet.
    /// </summary>
    public static bool CanAccessInternet
    {
      get
      {
        // Any non-blank value blocks access, including "0" or "false".
        if (IsInternetBlocked())
        {
          return false;
        }

        // Every registered platform must allow internet access. With no platforms registered this
        // returns true.
        foreach (var platform in Platforms)
        {
          if (!platform.Options.CanAccessInternet)
          {
            return false;
          }
        }

        return true;
      }
    }

    /// <summary>
    /// Synchronusly checks if this instance of RhinoCode and the current machine
    /// are connected to the internet.
    /// </summary>
    public static bool IsWebAccessible()
    {
      return CanAccessInternet && IsWebConnected(CONNECTION_TEST_URL);
    }

    /// <summary>
    /// Asynchronusly checks if this instance of RhinoCode and the current machine
    /// are connected to the internet.
    /// </summary>
    public static async Task<bool> IsWebAccessibleAsync()
    {
      var result = CanAccessInternet;
      if (result)
      {
        result = await IsWebConnectedAsync(CONNECTION_TEST_URL);
      }

      return result;
    }

    /// <summary>
    /// Synchronusly tests a web address to ensure it can be reached.
    /// </summary>
    public static bool IsWebConnected(string url = CONNECTION_TEST_URL)
    {
      bool connected = false;
      // check connectivity
      try
      {
        var request = (HttpWebRequest) WebRequest.Create(url);
        request.KeepAlive = false;
        request.Timeout = CONNECTION_TEST_TIMEOUT_MS;
        // Only a 200 response counts as connected. Error statuses, timeouts and DNS failures
        // throw, and the catch below turns them into false.
        using (var response = (HttpWebResponse) request.GetResponse())
          connected = response.StatusCode == HttpStatusCode.OK;
      }
      catch
      {
        /* Don't care, really */
      }

      return connected;
    }

    /// <summary>
    /// Asynchronusly tests a web address to ensure it can be reached.
    /// </summary>
    public static async Task<bool> IsWebConnectedAsync(string url = CONNECTION_TEST_URL)
    {

      bool connected = false;
      // check connectivity
      try
      {
        var request = (HttpWebRequest) WebRequest.Create(url);
        request.KeepAlive = false;
        // HttpWebRequest.Timeout does not apply to GetResponseAsync. The token aborts the request
        // after 1000 ms instead, and the abort makes the await throw, which reads as not
        // connected.
        using (var cts = new CancellationTokenSource(CONNECTION_TEST_TIMEOUT_MS))
        using (cts.Token.Register(request.Abort))
        {
          using var response = (HttpWebResponse) await request.GetResponseAsync();
          connected = response.StatusCode == HttpStatusCode.OK;
        }
      }
      catch
      {
        /* Don't care, really */
      }

      return connected;
    }


    /// <summary>
    /// Asynchronusly fetches the body of the content of a URI
    /// </summary>
    public static async Task<string> GetStringAsync(Uri fileUri, int timeoutSeconds = 10)
    {
      if (fileUri is null)
      {
        throw new ArgumentException("Uri cannot be null.", nameof(fileUri));
      }

      try
      {
        using var httpClient = new HttpClient();

        // You can also set the timeout for the request
        httpClient.Timeout = TimeSpan.FromSeconds(timeoutSeconds);

        return await httpClient.GetStringAsync(fileUri);
      }
      catch (HttpRequestException error)
      {
        Logger.Error($"HTTP error downloading text file | {error}");

        throw;
      }
      catch (Exception error)
      {
        Logger.Error($"Unexpected error downloading text file | {error}");

        throw;
      }
    }

    /// <summary>
    /// Gets whether the internet is blocked via environment variable.
    /// </summary>
    private static bool IsInternetBlocked()
    {
      return !string.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable(RHINOCODE_BLOCK_INTERNET_ENV_VAR));
    }

    #endregion

    #region Editor Helpers

    /// <summary>
    /// Gets and sets whether the <see cref="Mode.Editor"/> should provide detailed documentation for code editor features.
    /// </summary>
    /// <strong>Applies only to C#</strong>.
    public static bool DetailedEditorDocsCSharp { get; set; } = false;

    /// <summary>
    /// Gets and sets whether the <see cref="Mode.Editor"/> should provide detailed documentation for code editor features.
    /// </summary>
    /// <strong>Applies only to Python</strong>.
    public static bool DetailedEditorDocsPython { get; set; } = false;

    /// <summary>
    /// Gets whether the <see cref="Mode.Editor"/> should provide detailed documentation for code editor features.
    /// </summary>
    public static bool GetDetailedEditorDocs(string languageFamily)
    {
      // The match is exact and case-sensitive. Any other family, including "CSharp", gets false.
      switch (languageFamily)
      {
        case "csharp":
          return DetailedEditorDocsCSharp;
        case "python":
          return DetailedEditorDocsPython;
        default:
          return false;
      }
    }

    #endregion

    #region Completion Helpers

    /// <summary>
    /// Gets and sets whether the <see cref="Mode.Editor"/> should complete methods before typing.
    /// </summary>
    /// <strong>Applies only to C#</strong>.
    public static bool CompleteBeforeTyping { get; set; } = false;

    /// <summary>
    /// Gets and sets whether the <see cref="Mode.Editor"/> should complete only fitting keywords on type.
    /// </summary>
    /// <strong>Applies only to C#</strong>.
    public static bool CompleteFittingKeywords { get; set; } = false;

    #endregion

    #endregion

    #region Script Helpers

    /// <summary>
    /// Creates a <see cref="Code"/> from an <see cref="ICode"/>.
    /// </summary>
    public static Code CreateCode(ICode code)
    {
      return ICodeExtensions.CreateCode(code);
    }

    /// <summary>
    /// Creates a <see cref="Code"/> from an <see cref="IStorage"/>.
    /// </summary>
    public static Code CreateCode(IStorage storage)
    {
      return new StorageEntry(storage.Uri).CreateCode();
    }

    /// <summary>
    /// Creates a <see cref="Code"/> from a <see cref="Uri"/>.
    /// </summary>
    public static Code CreateCode(Uri uri)
    {
      return new StorageEntry(uri).CreateCode();
    }

    /// <summary>
    /// Creates a <see cref="Code"/> from source text.
    /// </summary>
    public static Code CreateCode(string text)
    {
      return new SourceCode(text).CreateCode();
    }

    /// <summary>
    /// Tries to create a <see cref="Code"/> from an <see cref="ICode"/>.
    /// </summary>
    public static bool TryCreateCode(ICode icode, out Code? code)
    {
      return ICodeExtensions.TryCreateCode(icode, out code);
    }

    /// <summary>
    /// Tries to create a <see cref="Code"/> from an <see cref="IStorage"/>.
    /// </summary>
    public static bool TryCreateCode(IStorage storage, out Code? code)
    {
      try
      {
        code = CreateCode(storage);
        return true;
      }
      catch
      {
        code = default;
        return false;
      }
    }

    /// <summary>
    /// Tries to create a <see cref="Code"/> from a <see cref="Uri"/>.
    /// </summary>
    public static bool TryCreateCode(Uri uri, out Code? code)
    {
      try
      {
        code = CreateCode(uri);
        return true;
      }
      catch
      {
        code = default;
        return false;
      }
    }

    /// <summary>
    /// Tries to create a <see cref="Code"/> from source text.
    /// </summary>
    public static bool TryCreateCode(string text, out Code? code)
    {
      try
      {
        code = CreateCode(text);
        return true;
      }
      catch
      {
        code = default;
        return false;
      }
    }

    /// <summary>
    /// Tries to restore the packages required by a <see cref="Code"/>.
    /// </summary>
    public static bool TryRestorePackages(Code code, IProgress<ProgressReport>? progress = default)
    {
      if (code is null)
      {
        throw new ArgumentNullException(nameof(code));
      }

      // Only failures during restore return false. A null argument still throws.
      try
      {
        // A restore without a progress report takes the overload that reports none.
        if (progress is null)
          code.RestorePackages();
        else
          code.RestorePackages(progress);
        return true;
      }
      catch
      {
      }

      return false;
    }

    /// <summary>
    /// Tries to restore the packages required by an <see cref="ICode"/>.
    /// </summary>
    public static bool TryRestorePackages(ICode icode, IProgress<ProgressReport>? progress = default)
    {
      if (icode is null)
      {
        throw new ArgumentNullException(nameof(icode));
      }

      try
      {
        var code = ICodeExtensions.CreateCode(icode);
        if (progress is null)
          code.RestorePackages();
        else
          code.RestorePackages(progress);
        return true;
      }
      catch
      {
      }

      return false;
    }

    /// <summary>
    /// Tries to restore the packages required by a script in an <see cref="IStorage"/>.
    /// </summary>
    public static bool TryRestorePackages(IStorage storage, IProgress<ProgressReport>? progress = default)
    {
      if (storage is null)
      {
        throw new ArgumentNullException(nameof(storage));
      }

      return TryRestorePackages(new StorageEntry(storage.Uri), progress);
    }

    /// <summary>
    /// Tries to restore the packages required by a script at a <see cref="Uri"/>.
    /// </summary>
    public static bool TryRestorePackages(Uri uri, IProgress<ProgressReport>? progress = default)
    {
      if (uri is null)
      {
        throw new ArgumentNullException(nameof(uri));
      }

      return TryRestorePackages(new StorageEntry(uri), progress);
    }

    /// <summary>
    /// Tries to restore the packages required by source text.
    /// </summary>
    public static bool TryRestorePackages(string text, IProgress<ProgressReport>? progress = default)
    {
      // An empty string throws ArgumentNullException. Whitespace-only text is passed through.
      if (string.IsNullOrEmpty(text))
      {
        throw new ArgumentNullException(nameof(text));
      }

      return TryRestorePackages(new SourceCode(text), progress);
    }

    /// <summary>
    /// Runs a <see cref="Code"/> in the given context.
    /// </summary>
    public static Code RunScript(Code code, RunContext context)
    {
      if (code is null)
      {
        throw new ArgumentNullException(nameof(code));
      }

      code.Run(context);
      return code;
    }

    /// <summary>
    /// Runs an <see cref="ICode"/> in the given context.
    /// </summary>
    public static Code RunScript(ICode icode, RunContext context)
    {
      if (icode is null)
      {
        throw new ArgumentNullException(nameof(icode));
      }

      var code = ICodeExtensions.CreateCode(icode);
      code.Run(context);
      return code;
    }

    /// <summary>
    /// Runs a script in an <see cref="IStorage"/> in the given context.
    /// </summary>
    public static Code RunScript(IStorage storage, RunContext context)
    {
      if (storage is null)
      {
        throw new ArgumentNullException(nameof(storage));
      }

      return RunScript(new StorageEntry(storage.Uri), context);
    }

    /// <summary>
    /// Runs a script at a <see cref="Uri"/> in the given context.
    /// </summary>
    public static Code RunScript(Uri uri, RunContext context)
    {
      if (uri is null)
      {
        throw new ArgumentNullException(nameof(uri));
      }

      return RunScript(new StorageEntry(uri), context);
    }

    /// <summary>
    /// Runs source text in the given context.
    /// </summary>
    public static Code RunScript(string text, RunContext context)
    {
      if (string.IsNullOrEmpty(text))
      {
        throw new ArgumentNullException(nameof(text));
      }

      return RunScript(new SourceCode(text), context);
    }

    /// <summary>
    /// Runs a <see cref="Code"/>.
    /// </summary>
    public static Code RunScript(Code code)
    {
      if (code is null)
      {
        throw new ArgumentNullException(nameof(code));
      }

      code.Run();
      return code;
    }

    /// <summary>
    /// Runs an <see cref="ICode"/>.
    /// </summary>
    public static Code RunScript(ICode icode)
    {
      if (icode is null)
      {
        throw new ArgumentNullException(nameof(icode));
      }

      var code = ICodeExtensions.CreateCode(icode);
      code.Run();
      return code;
    }

    /// <summary>
    /// Runs a script in an <see cref="IStorage"/>.
    /// </summary>
    public static Code RunScript(IStorage storage)
    {
      if (storage is null)
      {
        throw new ArgumentNullException(nameof(storage));
      }

      return RunScript(new StorageEntry(storage.Uri));
    }

    /// <summary>
    /// Runs a script at a <see cref="Uri"/>.
    /// </summary>
    public static Code RunScript(Uri uri)
    {
      if (uri is null)
      {
        throw new ArgumentNullException(nameof(uri));
      }

      return RunScript(new StorageEntry(uri));
    }

    /// <summary>
    /// Runs source text.
    /// </summary>
    public static Code RunScript(string text)
    {
      if (string.IsNullOrEmpty(text))
      {
        throw new ArgumentNullException(nameof(text));
      }

      return RunScript(new SourceCode(text));
    }

    /// <summary>
    /// Runs a <see cref="Code"/> asynchronously in the given context.
    /// </summary>
    public static async Task<Code> RunScriptAsync(Code code, RunContext context)
    {
      if (code is null)
      {
        throw new ArgumentNullException(nameof(code));
      }

      await code.RunAsync(context);
      return code;
    }

    /// <summary>
    /// Runs an <see cref="ICode"/> asynchronously in the given context.
    /// </summary>
    public static async Task<Code> RunScriptAsync(ICode icode, RunContext context)
    {
      if (icode is null)
      {
        throw new ArgumentNullException(nameof(icode));
      }

      var code = ICodeExtensions.CreateCode(icode);
      await code.RunAsync(context);
      return code;
    }

    /// <summary>
    /// Runs a script in an <see cref="IStorage"/> asynchronously in the given context.
    /// </summary>
    public static Task<Code> RunScriptAsync(IStorage storage, RunContext context)
    {
      if (storage is null)
      {
        throw new ArgumentNullException(nameof(storage));
      }

      return RunScriptAsync(new StorageEntry(storage.Uri), context);
    }

    /// <summary>
    /// Runs a script at a <see cref="Uri"/> asynchronously in the given context.
    /// </summary>
    public static Task<Code> RunScriptAsync(Uri uri, RunContext context)
    {
      if (uri is null)
      {
        throw new ArgumentNullException(nameof(uri));
      }

      return RunScriptAsync(new StorageEntry(uri), context);
    }

    /// <summary>
    /// Runs source text asynchronously in the given context.
    /// </summary>
    public static Task<Code> RunScriptAsync(string text, RunContext context)
    {
      if (string.IsNullOrEmpty(text))
      {
        throw new ArgumentNullException(nameof(text));
      }

      return RunScriptAsync(new SourceCode(text), context);
    }

    /// <summary>
    /// Runs a <see cref="Code"/> asynchronously.
    /// </summary>
    public static async Task<Code> RunScriptAsync(Code code)
    {
      if (code is null)
      {
        throw new ArgumentNullException(nameof(code));
      }

      await code.RunAsync();
      return code;
    }

    /// <summary>
    /// Runs an <see cref="ICode"/> asynchronously.
    /// </summary>
    public static async Task<Code> RunScriptAsync(ICode icode)
    {
      if (icode is null)
      {
        throw new ArgumentNullException(nameof(icode));
      }

      var code = ICodeExtensions.CreateCode(icode);
      await code.RunAsync();
      return code;
    }

    /// <summary>
    /// Runs a script in an <see cref="IStorage"/> asynchronously.
    /// </summary>
    public static Task<Code> RunScriptAsync(IStorage storage)
    {
      if (storage is null)
      {
        throw new ArgumentNullException(nameof(storage));
      }

      return RunScriptAsync(new StorageEntry(storage.Uri));
    }

    /// <summary>
    /// Runs a script at a <see cref="Uri"/> asynchronously.
    /// </summary>
    public static Task<Code> RunScriptAsync(Uri uri)
    {
      if (uri is null)
      {
        throw new ArgumentNullException(nameof(uri));
      }

      return RunScriptAsync(new StorageEntry(uri));
    }

    /// <summary>
    /// Runs source text asynchronously.
    /// </summary>
    public static Task<Code> RunScriptAsync(string text)
    {
      if (string.IsNullOrEmpty(text))
      {
        throw new ArgumentNullException(nameof(text));
      }

      return RunScriptAsync(new SourceCode(text));
    }

    /// <summary>
    /// Runs a <see cref="Code"/> in the given context, asynchronously only if its specs ask for it.
    /// </summary>
    public static async Task<Code> RunScriptAsyncMaybe(Code code, RunContext context)
    {
      if (code is null)
      {
        throw new ArgumentNullException(nameof(code));
      }

      // Specs are parsed from the code text. Without an explicit async spec the code runs
      // synchronously on the caller's thread, and the returned task is already complete.
      if (code.Text.GetExecSpecs().GetAsyncOrDefault(false))
      {
        await code.RunAsync(context);
      }
      else
      {
        code.Run(context);
      }

      return code;
    }

    /// <summary>
    /// Runs an <see cref="ICode"/> in the given context, asynchronously only if its specs ask for it.
    /// </summary>
    public static async Task<Code> RunScriptAsyncMaybe(ICode icode, RunContext context)
    {
      if (icode is null)
      {
        throw new ArgumentNullException(nameof(icode));
      }

      var code = ICodeExtensions.CreateCode(icode);
      if (code.Text.GetExecSpecs().GetAsyncOrDefault(false))
      {
        await code.RunAsync(context);
      }
      else
      {
        code.Run(context);
      }

      return code;
    }

    /// <summary>
    /// Runs a script in an <see cref="IStorage"/> in the given context, asynchronously only if its specs ask for it.
    /// </summary>
    public static Task<Code> RunScriptAsyncMaybe(IStorage storage, RunContext context)
    {
      if (storage is null)
      {
        throw new ArgumentNullException(nameof(storage));
      }

      return RunScriptAsyncMaybe(new StorageEntry(storage.Uri), context);
    }

    /// <summary>
    /// Runs a script at a <see cref="Uri"/> in the given context, asynchronously only if its specs ask for it.
    /// </summary>
    public static Task<Code> RunScriptAsyncMaybe(Uri uri, RunContext context)
    {
      if (uri is null)
      {
        throw new ArgumentNullException(nameof(uri));
      }

      return RunScriptAsyncMaybe(new StorageEntry(uri), context);
    }

    /// <summary>
    /// Runs source text in the given context, asynchronously only if its specs ask for it.
    /// </summary>
    public static Task<Code> RunScriptAsyncMaybe(string text, RunContext context)
    {
      if (string.IsNullOrEmpty(text))
      {
        throw new ArgumentNullException(nameof(text));
      }

      return RunScriptAsyncMaybe(new SourceCode(text), context);
    }

    /// <summary>
    /// Runs a <see cref="Code"/>, asynchronously only if its specs ask for it.
    /// </summary>
    public static async Task<Code> RunScriptAsyncMaybe(Code code)
    {
      if (code is null)
      {
        throw new ArgumentNullException(nameof(code));
      }

      if (code.Text.GetExecSpecs().GetAsyncOrDefault(false))
      {
        await code.RunAsync();
      }
      else
      {
        code.Run();
      }

      return code;
    }

    /// <summary>
    /// Runs an <see cref="ICode"/>, asynchronously only if its specs ask for it.
    /// </summary>
    public static async Task<Code> RunScriptAsyncMaybe(ICode icode)
    {
      if (icode is null)
      {
        throw new ArgumentNullException(nameof(icode));
      }

      var code = ICodeExtensions.CreateCode(icode);
      if (code.Text.GetExecSpecs().GetAsyncOrDefault(false))
      {
        await code.RunAsync();
      }
      else
      {
        code.Run();
      }

      return code;
    }

    /// <summary>
    /// Runs a script in an <see cref="IStorage"/>, asynchronously only if its specs ask for it.
    /// </summary>
    public static Task<Code> RunScriptAsyncMaybe(IStorage storage)
    {
      if (storage is null)
      {
        throw new ArgumentNullException(nameof(storage));
      }

      return RunScriptAsyncMaybe(new StorageEntry(storage.Uri));
    }

    /// <summary>
    /// Runs a script at a <see cref="Uri"/>, asynchronously only if its specs ask for it.
    /// </summary>
    public static Task<Code> RunScriptAsyncMaybe(Uri uri)
    {
      if (uri is null)
      {
        throw new ArgumentNullException(nameof(uri));
      }

      return RunScriptAsyncMaybe(new StorageEntry(uri));
    }

    /// <summary>
    /// Runs source text, asynchronously only if its specs ask for it.
    /// </summary>
    public static Task<Code> RunScriptAsyncMaybe(string text)
    {
      if (string.IsNullOrEmpty(text))
      {
        throw new ArgumentNullException(nameof(text));
      }

      return RunScriptAsyncMaybe(new SourceCode(text));
    }

    #endregion

    #region Core

    /// <summary>
    /// Gets and sets a value indicating whether status events should be reported to the console.
    /// </summary>
    public static bool ReportProgressToConsole { get; set; } = false;

    /// <summary>
    /// Gets and sets the <see cref="ILogger"/>.
    /// </summary>
    public static ILogger Logger { get; set; } = new Logger(LogsDirectory);

    /// <summary>
    /// Gets platforms.
    /// </summary>
    public static PlatformRegistry Platforms { get; } = new PlatformRegistry();

    /// <summary>
    /// Gets project servers.
    /// </summary>
    public static ProjectServerRegistry ProjectServers { get; } = new ProjectServerRegistry();

    /// <summary>
    /// Gets environments.
    /// </summary>
    public static EnvironsRegistry PackageEnvirons { get; } = new EnvironsRegistry();

    /// <summary>
    /// Gets language runtimes.
    /// </summary>
    public static LanguageRegistry Languages { get; } = new LanguageRegistry();

    /// <summary>
    /// Gets storage sites.
    /// </summary>
    public static StorageSiteRegistry StorageSites { get; } = new StorageSiteRegistry();

    /// <summary>
    /// Gets param converters.
    /// </summary>
    public static ParamConverterRegistry ParamConverters { get; } = new ParamConverterRegistry();

    /// <summary>
    /// Gets profiler queries and their measures.
    /// </summary>
    public static Execution.Profiling.QueryRegistry ProfilerQueries { get; } = new Execution.Profiling.QueryRegistry();

    #endregion

    #region Stage

    /// <summary>
    /// <see cref="Stage"/> helpers.
    /// </summary>
    public static class Stage
    {
      /// <summary>
      /// Gets the work directory.
      /// </summary>
      public static string Directory => Path.Combine(RhinoCode.Directory, "stage");

      /// <summary>
      /// Default age for Purge(): older stage artifacts are removed.
      /// </summary>
      private readonly static TimeSpan s_purgeAnyBefore = TimeSpan.FromDays(30);

      /// <summary>
      /// Gets a new random stage directory.
      /// </summary>
      public static string New()
      {
        // Only the parent stage folder is created. The random subfolder is left for the caller to
        // create.
        Directory.EnsureDirectory();
        return Path.Combine(Directory, Path.GetRandomFileName());
      }

      /// <summary>
      /// Gets a new named but deterministic stage directory.
      /// </summary>
      public static string New(string name)
      {
        // The same name always maps to the same path, and nothing is created.
        return Path.Combine(Directory, name);
      }

      /// <summary>
      /// Creates a deterministic, unique Id from a generic <see cref="string"/>.
      /// </summary>
      public static string CreateUniqueId(string value)
      {
        using var sha256 = SHA256.Create();
        var bytes = sha256.ComputeHash(Encoding.UTF8.GetBytes(value));
        // SHA-256 gives 32 bytes, and only the last 6 are kept. Those 48 bits encode to exactly 8
        // Base64 characters with no padding. '/' becomes '_' so the id can be a folder name; '+'
        // is kept.
        var result = Convert.ToBase64String(bytes.Skip(bytes.Length - 6).Take(6).ToArray()).Replace("/", "_");
        // The string is always 8 characters long, so this returns all of it. Equal input always
        // gives an equal id. Different inputs can share an id, because only 48 bits survive.
        return result.Substring(result.Length - 8, 8);
      }

      /// <summary>
      /// Purges all stage artifacts.
      /// </summary>
      public static void Purge()
      {
        Directory.PurgeFiles(s_purgeAnyBefore);
      }

      /// <summary>
      /// Purges all stage artifacts.
      /// </summary>
      public static void Purge(TimeSpan before)
      {
        Directory.PurgeFiles(before);
      }

      /// <summary>
      /// <see cref="LanguageLibraries"/> helpers.
      /// </summary>
      public static class LanguageLibraries
      {
        /// <summary>
        /// Gets the work directory.
        /// </summary>
        public static string Directory => Path.Combine(RhinoCode.Directory, "libs");

        private const char SPLITTER = '.';
        private readonly static TimeSpan s_purgeAnyBefore;

        /// <summary>
        /// This runs once, on first use of this class, against the root set at that moment. A root
        /// changed later through SetDirectory does not get its libs folder created here.
        /// </summary>
        static LanguageLibraries()
        {
          s_purgeAnyBefore = TimeSpan.FromDays(30);
          Directory.EnsureDirectory();
        }

        /// <summary>
        /// Tries to find a stage for an <see cref="IDeployedLanguageLibrary"/>.
        /// </summary>
        public static bool TryFindStage(IDeployedLanguageLibrary library, LibraryBuildOptions options, out CompileReference? reference)
        {
          reference = default;

          if (TryGetStage(library, options, out var id, out var cachePath))
          {
            // A deployed library is expected as a folder named after the library inside its cache
            // folder.
            var location = Path.Combine(cachePath.ToString(), library.Name);
            if (System.IO.Directory.Exists(location))
            {
              reference = CompileReference.FromPath(location);
              return true;
            }
          }

          return false;
        }

        /// <summary>
        /// Tries to find a stage for an <see cref="ICompiledLanguageLibrary"/>.
        /// </summary>
        public static bool TryFindStage(ICompiledLanguageLibrary library, LibraryBuildOptions options, out CompileReference? reference)
        {
          reference = default;

          if (TryGetStage(library, options, out var id, out var cachePath))
          {
            // A compiled library is expected as "<Name>.dll" directly inside its cache folder.
            var location = Path.Combine(cachePath, library.Name + ".dll");
            if (File.Exists(location))
            {
              reference = CompileReference.FromCompiledLanguageLibrary(library, location);
              return true;
            }
          }

          return false;
        }

        /// <summary>
        /// Tries to stage an <see cref="ILanguageLibrary"/>.
        /// </summary>
        public static bool TryStage(ILanguageLibrary library, LibraryBuildOptions options, out string id, out string cachePath)
        {
          // The id and path are computed the same way as in TryGetStage, so a build placed here is
          // found by TryFindStage later. This always returns true.
          id = CreateUniqueId(library.Signature);

          cachePath = GetCachePath(id, options);

          System.IO.Directory.Exists(cachePath);

          return true;
        }

        /// <summary>
        /// Tries to unstage an <see cref="ILanguageLibrary"/>.
        /// </summary>
        public static bool TryUnStage(ILanguageLibrary library, LibraryBuildOptions options)
        {
          // This returns false both when nothing was staged and when the delete fails; a failure
          // is logged.
          var cachePath = GetCachePath(CreateUniqueId(library.Signature), options);
          if (System.IO.Directory.Exists(cachePath))
          {
            try
            {
              System.IO.Directory.Delete(cachePath, true);
              return true;
            }
            catch (Exception error)
            {
              Logger.Error($"Error unstaging library {library} | {error}");
            }
          }

          return false;
        }

        /// <summary>
        /// Gets a stage ID and cache path for a given library.
        /// </summary>
        private static bool TryGetStage(ILanguageLibrary library, LibraryBuildOptions options, out string id, out string cachePath)
        {
          id = CreateUniqueId(library.Signature);

          cachePath = GetCachePath(id, options);
          if (System.IO.Directory.Exists(cachePath))
          {
            return true;
          }

          return false;
        }

        /// <summary>
        /// Gets a cache path for a given stage ID.
        /// </summary>
        private static string GetCachePath(string id, LibraryBuildOptions options)
        {
          // The moniker comes only from the framework kind, so every framework version of one kind
          // shares a folder. The build kind is added only when it is not None.
          var monikerFolder = id + SPLITTER + TargetFramework.GetMoniker(options.TargetFramework.Kind);
          if (options.BuildKind is not BuildKind.None)
          {
            monikerFolder += SPLITTER + options.BuildKind.GetValueName();
          }
          // The folder is named "<id>.<moniker>" or "<id>.<moniker>.<build kind>". It sits under
          // BuildPath when one is given, otherwise under the libs folder. GetFullPath resolves a
          // relative BuildPath against the current working directory.
          return Path.GetFullPath(Path.Combine(options.HasBuildPath ? options.BuildPath : Directory, monikerFolder));
        }
      }
    }

    #endregion

    #region DiagnosticsIds

    /// <summary>
    /// Diagnostic Ids.
    /// </summary>
    public static class DiagnosticIds
    {
      public const string CodeRefMissing = "RCODE_EXEC01";

      public const string CodeRefLoad = "RCODE_EXEC02";

      public const string CodeBuild = "RCODE_EXEC03";

      public const string CodeExecute = "RCODE_EXEC04";

      public const string LibraryRefMissing = "RCODE_LIB01";

      public const string LibraryRefLoad = "RCODE_LIB02";

      public const string LibraryBuild = "RCODE_LIB03";

      public const string LibraryStage = "RCODE_LIB04";

      public const string PackageRefParse = "RCODE_PKG01";

      public const string PackageRefLegacy = "RCODE_PKG02";
    }

    #endregion
  }

}
