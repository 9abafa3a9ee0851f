// Stand-in for the CAD host's runtime utilities: exception reports go to the console.
using System;

namespace Rhino.Runtime
{
  public static class HostUtils
  {
    public static void ExceptionReport(Exception ex)
    {
      ExceptionReport(null, ex);
    }

    public static void ExceptionReport(string source, Exception ex)
    {
      if (ex == null) return;
      OnExceptionReport?.Invoke(source, ex);
      Console.WriteLine(string.IsNullOrEmpty(source) ? "Exception: {1}" : "Exception ({0}): {1}", source, ex);
    }

    /// <summary>The running program's name and version (those of its entry assembly).</summary>
    public static void GetCurrentProcessInfo(out string processName, out Version processVersion)
    {
      var entry = System.Reflection.Assembly.GetEntryAssembly()?.GetName();
      processName = entry?.Name ?? System.Diagnostics.Process.GetCurrentProcess().ProcessName;
      processVersion = entry?.Version ?? new Version(0, 0);
    }

    public static bool RunningOnWindows => Environment.OSVersion.Platform == PlatformID.Win32NT;
    public static bool RunningOnOSX => false;
    public static bool RunningOnLinux => !RunningOnWindows;
    public static bool RunningInDarkMode => false;
    public static bool RunningInMono => Type.GetType("Mono.Runtime") != null;

    static readonly System.Collections.Generic.Dictionary<string, EventHandler<NamedParametersEventArgs>> s_named_callbacks =
      new System.Collections.Generic.Dictionary<string, EventHandler<NamedParametersEventArgs>>(StringComparer.Ordinal);

    /// <summary>Registers a callback that the host or other code runs by name.</summary>
    public static void RegisterNamedCallback(string name, EventHandler<NamedParametersEventArgs> callback) { s_named_callbacks[name] = callback; }
    public static void RemoveNamedCallback(string name) { s_named_callbacks.Remove(name); }
    /// <summary>Runs the callback registered under the name; false when there is none.</summary>
    public static bool ExecuteNamedCallback(string name, NamedParametersEventArgs args)
    {
      if (!s_named_callbacks.TryGetValue(name, out var callback)) return false;
      callback(null, args ?? new NamedParametersEventArgs());
      return true;
    }
    /// <summary>Registers a command made at run time (not a class of its own) with its plug-in.</summary>
    public static void RegisterDynamicCommand(PlugIns.PlugIn plugin, Commands.Command command)
    {
      if (plugin == null || command == null) return;
      command.PlugIn = plugin;
    }
    public static void DebugString(string msg) { System.Diagnostics.Debug.WriteLine(msg); }
    public static void DebugString(string format, params object[] args) { System.Diagnostics.Debug.WriteLine(string.Format(format, args)); }
    public static void LogDebugEvent(string message) { System.Diagnostics.Debug.WriteLine(message); }
    public static bool RunningOnServer => false;
    public static bool RunningInNetCore => false;
    /// <summary>The stand-in host is a program of its own, not hosted in another process.</summary>
    public static bool RunningOnRhinoCore => false;
    /// <summary>The folder packages are installed to for the current user or for all users.</summary>
    public static string AutoInstallPlugInFolder(bool currentUser)
    {
      var root = Environment.GetFolderPath(currentUser ? Environment.SpecialFolder.ApplicationData : Environment.SpecialFolder.CommonApplicationData);
      return System.IO.Path.Combine(root, "Host", "packages", RhinoApp.ExeVersion + ".0");
    }
    public static System.Reflection.Assembly LoadAssemblyFromName(string name) { return System.Reflection.Assembly.Load(name); }
    public static System.Reflection.Assembly LoadAssemblyFromName(System.Reflection.AssemblyName name) { return System.Reflection.Assembly.Load(name); }
    public static void ClearFpuExceptionStatus() { }
    /// <summary>OLE busy alerts do not occur here.</summary>
    public static void DisplayOleAlerts(bool display) { }
    public static System.Reflection.Assembly LoadAssemblyFromStream(System.IO.Stream stream)
    {
      using (var ms = new System.IO.MemoryStream()) { stream.CopyTo(ms); return System.Reflection.Assembly.Load(ms.ToArray()); }
    }
    /// <summary>Calls the method; an exception it throws is reported, not passed on.</summary>
    public static void SafeInvoke(Delegate method, params object[] args)
    {
      try { method?.DynamicInvoke(args); }
      catch (System.Reflection.TargetInvocationException ex) { ExceptionReport(ex.InnerException ?? ex); }
    }
    public static string DeviceName => Environment.MachineName;
    /// <summary>This computer's id: the same on every run.</summary>
    public static Guid DeviceId
    {
      get
      {
        using (var md5 = System.Security.Cryptography.MD5.Create())
          return new Guid(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Environment.MachineName)));
      }
    }
    public delegate void ExceptionReportDelegate(string source, Exception ex);
    /// <summary>Raised for each exception reported.</summary>
    public static event ExceptionReportDelegate OnExceptionReport;
    /// <summary>Whether the package manager may offer daily builds; kept for the session.</summary>
    public static bool DailyBuildDownloadsEnabled { get; set; }
    /// <summary>The printers installed on this computer.</summary>
    public static string[] GetPrinterNames()
    {
      var names = new System.Collections.Generic.List<string>();
      try { foreach (string name in System.Drawing.Printing.PrinterSettings.InstalledPrinters) names.Add(name); }
      catch (Exception) { }
      return names.ToArray();
    }
    /// <summary>The paper sizes (forms) a printer offers.</summary>
    public static string[] GetPrinterFormNames(string printerName)
    {
      var names = new System.Collections.Generic.List<string>();
      try { foreach (System.Drawing.Printing.PaperSize size in new System.Drawing.Printing.PrinterSettings { PrinterName = printerName }.PaperSizes) names.Add(size.PaperName); }
      catch (Exception) { }
      return names.ToArray();
    }
    /// <summary>The width and height, in millimeters, of a printer's paper size.</summary>
    public static bool GetPrinterFormSize(string printerName, string formName, out double widthMillimeters, out double heightMillimeters)
    {
      widthMillimeters = heightMillimeters = 0;
      try
      {
        foreach (System.Drawing.Printing.PaperSize size in new System.Drawing.Printing.PrinterSettings { PrinterName = printerName }.PaperSizes)
        {
          if (size.PaperName != formName) continue;
          // PaperSize is in hundredths of an inch.
          widthMillimeters = size.Width * 0.254; heightMillimeters = size.Height * 0.254;
          return true;
        }
      }
      catch (Exception) { }
      return false;
    }
    /// <summary>Adds the new package folders to the search paths, leaving out each package that has a folder there already.
    /// A package folder is .../name/version[/framework].</summary>
    public static void AddSearchPathsWithoutDuplicatePackages(ref System.Collections.Generic.List<string> searchPaths, System.Collections.Generic.IEnumerable<System.IO.DirectoryInfo> newPaths)
    {
      string PackageName(string path)
      {
        var parts = path.Replace('\\', '/').TrimEnd('/').Split('/');
        for (int i = parts.Length - 1; i > 0; i--)
          if (parts[i].Contains(".") && Version.TryParse(parts[i], out _)) return parts[i - 1];
        return path;
      }
      var names = new System.Collections.Generic.HashSet<string>(System.Linq.Enumerable.Select(searchPaths, PackageName), StringComparer.OrdinalIgnoreCase);
      foreach (var dir in newPaths)
      {
        var name = PackageName(dir.FullName);
        if (names.Add(name)) searchPaths.Add(dir.FullName);
      }
    }
    public static System.Reflection.Assembly LoadAssemblyFrom(string path) { return System.Reflection.Assembly.LoadFrom(path); }
  }
}
