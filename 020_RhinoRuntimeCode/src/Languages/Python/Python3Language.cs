using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

using Python.Runtime;

using Rhino.Runtime.Code.Environments;

namespace Rhino.Runtime.Code.Languages.Python
{
  /// <summary>
  /// The Python 3 script language, run by the machine's CPython through pythonnet. A script names
  /// it with a "#! python 3" header line or a .py/.py3 file.
  /// </summary>
  public sealed class Python3Language : Language<Python3Code>
  {
    /// <summary>
    /// Environment variable naming the CPython shared library to load.
    /// </summary>
    public const string PYTHON_DLL_VARIABLE = "PYTHONNET_PYDLL";

    static readonly string[] s_libraryDirs =
    {
      "/usr/lib/x86_64-linux-gnu", "/usr/lib/aarch64-linux-gnu", "/usr/lib", "/usr/local/lib",
    };

    static readonly object s_lock = new object();
    static bool s_started;

    readonly LanguageIdentity m_id;

    Python3Language(string libraryPath, Version version)
    {
      LibraryPath = libraryPath;
      m_id = new LanguageIdentity("Python 3", "mcneel.pythonnet.python", version);
      Support = new Python3Support(this);
    }

    /// <summary>
    /// The CPython shared library this language runs on.
    /// </summary>
    public string LibraryPath { get; }

    /// <summary>
    /// Registers the language with the runtime, once, when a CPython 3 library is found.
    /// </summary>
    public static bool Register(LanguageRegistry registry)
    {
      if (!TryFindLibrary(out string path, out Version version))
        return false;

      var language = new Python3Language(path, version);
      lock (registry)
        if (registry.OfIdentity(language.Id) is null)
          registry.Register(language);

      // The packages a Python script requires come from the Python package index.
      PythonEnvirons.User.PythonVersion = version;
      lock (RhinoCode.PackageEnvirons)
        if (RhinoCode.PackageEnvirons.OfIdentity(PythonEnvirons.User.Id) is null)
          RhinoCode.PackageEnvirons.Register(PythonEnvirons.User);
      return true;
    }

    /// <summary>
    /// Finds the CPython 3 shared library: the one the environment names, else the newest in the
    /// system library folders.
    /// </summary>
    public static bool TryFindLibrary(out string path, out Version version)
    {
      var namePattern = new Regex(@"libpython(?<major>3)\.(?<minor>\d+)\.so(\.[\d.]+)?$");
      var candidates = new List<string>();
      var given = Environment.GetEnvironmentVariable(PYTHON_DLL_VARIABLE);
      if (!string.IsNullOrEmpty(given))
        candidates.Add(given);
      foreach (var dir in s_libraryDirs.Where(Directory.Exists))
        candidates.AddRange(Directory.GetFiles(dir, "libpython3.*.so*").OrderByDescending(p => p, StringComparer.Ordinal));

      foreach (var candidate in candidates)
      {
        var match = namePattern.Match(Path.GetFileName(candidate));
        if (File.Exists(candidate) && match.Success)
        {
          path = candidate;
          version = new Version(3, int.Parse(match.Groups["minor"].Value), 0);
          return true;
        }
      }

      path = null;
      version = null;
      return false;
    }

    /// <summary>
    /// Starts the interpreter once for the process, with the installed packages on its path; any
    /// thread may then take the lock.
    /// </summary>
    internal void EnsureStarted()
    {
      lock (s_lock)
      {
        if (s_started)
          return;

        if (!PythonEngine.IsInitialized)
        {
          global::Python.Runtime.Runtime.PythonDLL = LibraryPath;
          PythonEngine.Initialize();
          using (var sys = Py.Import("sys"))
            sys.GetAttr("path").InvokeMethod("insert", new PyInt(0), new PyString(PythonEnvirons.User.Shared.Location));
          PythonEngine.BeginAllowThreads();
        }
        s_started = true;
      }
    }

    static readonly ILanguageSpecifier[] s_specifiers =
    {
      TextLanguageSpecifier.HashBang,
      StorageExtensionLanguageSpecifier.Python,
      StorageExtensionLanguageSpecifier.Python3,
    };

    public override LanguageIdentity Id => m_id;
    public override IEnvirons Environs => PythonEnvirons.User;
    public override ISupport Support { get; }
    public override IEnumerable<ILanguageSpecifier> Specifiers => s_specifiers;
    public override Python3Code CreateCode() => new Python3Code(this);
    public override LanguageStoredLibrary CreateLibrary(Uri uri) => LanguageStoredLibrary.Empty;
    public override LanguageSourceLibrary CreateLibrary(string name) => LanguageSourceLibrary.Empty;
  }
}
