/*
 * Backs the package manager window: it lists installed packages and packages from the configured
 * sources, wrapping each as a PackageInformation in one of two filter collections. Populate starts
 * background tasks that fetch versions and icons through the shared YakClient, then push results
 * and spinner or error state onto the UI thread with Application.Instance.Invoke. Online searches
 * share one CancellationTokenSource, so a new search cancels the previous one, and they reuse a
 * cache keyed by lowercased package name. After an install or uninstall, callers keep both lists
 * in step through UpdateNewlyInstalledPackage and UpdateUninstalledPackage.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.Runtime;
using Rhino.UI;
using Yak;

namespace Commands.ViewModels
{
  class PackageManagerViewModel : ViewModel
  {
    /// <summary>
    /// Mirror of CommandsPlugIn.PackageManagerApplicationRestartRequired; the getter overwrites it
    /// on every read, so the plug-in flag is the real value.
    /// </summary>
    bool m_global_restart_required;
    bool _include_pre_releases;
    PersistentSettings _settings;
    /// <summary>
    /// The setter also raises IncludePrereleases, since that property reads and writes its value
    /// through these settings.
    /// </summary>
    private PersistentSettings Settings
    {
      get => _settings;
      set
      {
        SetProperty(value, ref _settings, nameof(Settings));
        RaisePropertyChanged(nameof(IncludePrereleases));
      }
    }

    string _search_term = "";
    /// <summary>
    /// Keyed by lowercased package name. A null value records a package with no compatible version,
    /// so later lookups return null without asking the source again.
    /// </summary>
    readonly ConcurrentDictionary<string, PackageInformation> _cache = new ConcurrentDictionary<string, PackageInformation>();
    PackageInformation _selected_package;
    private readonly YakClient _yak;
    /// <summary>
    /// Taken once in the constructor. GetInstalledPackages and GetPackageInformation both read this
    /// snapshot, so installs made later are not in it.
    /// </summary>
    private readonly IEnumerable<Package> _installed;

    /// <summary>
    /// Both start true and are recomputed only when the matching selected package is set.
    /// </summary>
    public bool OnlineNoResults { get; set; } = true;
    public bool InstalledNoResults { get; set; } = true;

    Stopwatch _stopwatch;
    bool _spin = true;
    bool _auto_update_enabled;
    /// <summary>
    /// Caches icons loaded from embedded resources by resource name, so each resource is read only
    /// once.
    /// </summary>
    ConcurrentDictionary<string, Icon> _tempIconCache = new ConcurrentDictionary<string, Icon>();

    public PackageManagerViewModel(PersistentSettings settings, string searchTerm)
    {
      _yak = Commands.PackageManager.CreateYakClient("rhino_package_manager");//initialize it before the event handler setup below
      _yak.PackageInstalled += Yak_PackageInstalled;//setup an event handler to load new plug-ins immediately after they're installed
      // Listed after the handler is attached. The result feeds both the installed list and the
      // InstalledVersion of online packages.
      _installed = _yak.List();
      _include_pre_releases = settings.GetBool("ShowPreReleases", false);
      // Auto-update counts as on when the Options/PackageManager settings child does not exist.
      if (PersistentSettings.RhinoAppSettings.TryGetChild("Options", out var options) && options.TryGetChild("PackageManager", out var package_settings))
        _auto_update_enabled = package_settings.GetBool("CheckForUpdates", true);
      else
        _auto_update_enabled = true;

      InstalledPackagesFilterCollection = new FilterCollection<PackageInformation>();
      OnlinePackagesFilterCollection = new FilterCollection<PackageInformation>();

      // Assigned to the field directly rather than through Settings, so construction raises no
      // change notifications.
      _search_term = searchTerm;
      _settings = settings;
    }

    /// <summary>
    /// Compared case-insensitively. Packages with these names are dropped from online results
    /// before any version lookups.
    /// </summary>
    static readonly HashSet<string> _ignored_packages = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
    {
      "ShapeMap", "Grasshopper2", "Rhino-MCP-Platform"
    };

    /// <summary>
    /// Neither task is awaited. With installedOnly the installed task stops the spinner itself;
    /// otherwise the online task stops it when it ends.
    /// </summary>
    public void Populate(string searchTerm, bool installedOnly)
    {
      Task.Run(() => InstalledPackagesTask(installedOnly));
      if (!installedOnly)
        Task.Run(() => OnlinePackagesTask(searchTerm));
    }
    public YakClient TheOneYakClient => _yak;
    public string Sources => ApplicationSettings.PackageManagerSettings.Sources;
    /// <summary>The sources a client of the side panels installs from: the configured ones.</summary>
    public string Source => Sources;
    public bool StrictVersion => Commands.PackageManager.StrictVersion;

    /// <summary>
    /// Static, so it uses no instance state. It only loads plug-ins from a fresh install, not from
    /// an update.
    /// </summary>
    private static void Yak_PackageInstalled(object sender, PackageInstalledEventArgs e)
    {
      if (e == null) return;
      if (e.IsUpdate) return;

      // load the plug-ins with matching ids if they aren't already loaded
      var path = e.Path;
      // Only .rhp files directly in the install folder are loaded; files in subfolders are
      // ignored.
      var files = Directory.EnumerateFiles(path, "*.rhp", SearchOption.TopDirectoryOnly);
      foreach (var pluginPath in files)
      {
        // check the id to see if it's already loaded, to avoid loading itself again
        var id = PlugIn.IdFromPath(pluginPath);
        // When the id cannot be read (Guid.Empty), the already-loaded check is skipped and loading
        // is attempted anyway.
        if (id != Guid.Empty)
        {
          if (PlugIn.GetPlugInInfo(id)?.IsLoaded == true)
          {
            HostUtils.DebugString($"Package manager: plug-in already loaded: {pluginPath} ({id})");
            continue;
          }
        }
        PlugIn.LoadPlugIn(pluginPath, out _);
      }
    }

    /// <summary>
    /// The setter writes the shared plug-in flag first, so other readers of the flag see the change
    /// even before notification.
    /// </summary>
    public bool GlobalRestartRequired
    {
      get
      {
        m_global_restart_required = CommandsPlugIn.PackageManagerApplicationRestartRequired;
        return m_global_restart_required;
      }
      set
      {
        CommandsPlugIn.PackageManagerApplicationRestartRequired = value;
        SetProperty(value, ref m_global_restart_required, nameof(GlobalRestartRequired));
      }
    }
    public bool IncludePrereleases
    {
      get
      {
        return _include_pre_releases;
      }
      // Persists the choice, then sets Filter to null so every item is visible during the loop and
      // gets the new value, not only the ones shown. Reassigning PackageFilter then reapplies
      // filtering with the updated release state.
      set
      {
        Settings.SetBool("ShowPreReleases", value);
        SetProperty(value, ref _include_pre_releases, nameof(IncludePrereleases));
        InstalledPackagesFilterCollection.Filter = null;
        foreach (var p in InstalledPackagesFilterCollection)
          p.IncludePrereleases = value;
        InstalledPackagesFilterCollection.Filter = PackageFilter;
      }
    }
    /// <summary>
    /// Both accessors go to the application settings each time. When the Options/PackageManager
    /// child is missing, the setter changes only the local field and nothing is persisted.
    /// </summary>
    public bool AutoUpdate
    {
      get
      {
        if (PersistentSettings.RhinoAppSettings.TryGetChild("Options", out var options) && options.TryGetChild("PackageManager", out var package_settings))
          _auto_update_enabled = package_settings.GetBool("CheckForUpdates", true);
        else
          _auto_update_enabled = true;
        return _auto_update_enabled;
      }
      set
      {
        if (PersistentSettings.RhinoAppSettings.TryGetChild("Options", out var options) && options.TryGetChild("PackageManager", out var package_settings))
          package_settings.SetBool("CheckForUpdates", value);
        SetProperty(value, ref _auto_update_enabled, nameof(AutoUpdate));
      }
    }

    public string SearchTerm
    {
      get { return _search_term; }
      // Only the installed list is refreshed here; the online list changes only when a new
      // OnlinePackagesTask runs.
      set
      {
        _search_term = value;
        InstalledPackagesFilterCollection.Refresh();
        RaisePropertyChanged(nameof(SearchTerm));
      }
    }

    public PackageInformation InstalledSelectedPackage
    {
      get { return _selected_package; }
      // Resets the package before selecting it. InstalledNoResults becomes true exactly when the
      // selection is null, and its change is raised through Invoke on the UI thread.
      set
      {
        if (value is not null)
          value.Reset();
        SetProperty(value, ref _selected_package, nameof(InstalledSelectedPackage));
        InstalledNoResults = value == null;
        Application.Instance.Invoke(() => RaisePropertyChanged(nameof(InstalledNoResults)));
      }
    }

    PackageInformation _selected_online_package;
    public PackageInformation OnlineSelectedPackage
    {
      get { return _selected_online_package; }
      // Same pattern as InstalledSelectedPackage, for the online list and OnlineNoResults.
      set
      {
        if (value is not null)
          value.Reset();
        SetProperty(value, ref _selected_online_package, nameof(OnlineSelectedPackage));
        OnlineNoResults = value == null;
        Application.Instance.Invoke(() => RaisePropertyChanged(nameof(OnlineNoResults)));
      }
    }

    public bool Spin
    {
      get => _spin;
      set => SetProperty(value, ref _spin, nameof(Spin));
    }

    private string _error_msg;

    public string ErrorMessage
    {
      get => _error_msg;
      set => SetProperty(value, ref _error_msg, nameof(ErrorMessage));
    }

    public FilterCollection<PackageInformation> OnlinePackagesFilterCollection { get; set; }
    public FilterCollection<PackageInformation> InstalledPackagesFilterCollection { get; set; }

    /// <summary>
    /// A package with an installed version always passes the release check. An uninstalled one with
    /// only prereleases is hidden unless prereleases are shown. After that comes a case-insensitive
    /// substring match on the name, so the term "Kang" matches "kangaroo2"; a blank term matches
    /// everything.
    /// </summary>
    public bool PackageFilter(PackageInformation o)
    {
      bool filter = true;
      // Apply release filter
      if (!string.IsNullOrEmpty(o.InstalledVersion))
        filter = true;
      else if (!IncludePrereleases && !o.HasAReleaseVersion)
        filter = false;
      if (string.IsNullOrWhiteSpace(SearchTerm))
        return filter;

      return filter && o.Name.ToLowerInvariant().Contains(SearchTerm.ToLowerInvariant());
    }

    /// <summary>
    /// On failure the spinner is stopped whatever stopSpinner says, and the list is left unchanged.
    /// </summary>
    async Task InstalledPackagesTask(bool stopSpinner)
    {
      IEnumerable<PackageInformation> packages;
      try
      {
        packages = await GetInstalledPackages();
      } 
      catch (Exception ex)
      {
        Application.Instance.Invoke(() =>
        {
          ErrorMessage = $"Failed to fetch packages from source(s): \"{Sources}\"\n\n{ex.Message}";
          Spin = false;
        });
        return;
      }

      Application.Instance.Invoke(() =>
      {
        InstalledPackagesFilterCollection.AddRange(packages);
        // Sort, Filter and the first selection are set after AddRange, so the first visible item
        // by name is selected.
        InstalledPackagesFilterCollection.Sort = (a, b) => a.Name.CompareTo(b.Name);
        InstalledPackagesFilterCollection.Filter = PackageFilter;
        InstalledSelectedPackage = InstalledPackagesFilterCollection.FirstOrDefault();
        if (stopSpinner)
          Spin = false;
      });
    }

    /// <summary>
    /// Versions are fetched one package at a time. A failed lookup is ignored, and the package
    /// falls back to its locally known latest version.
    /// </summary>
    private async Task<IEnumerable<PackageInformation>> GetInstalledPackages()
    {
      var packages = new List<PackageInformation>();
      foreach (var p in _installed)
      {
        Yak.Version[] versions = [];
        try
        {
          versions = await _yak.Version.GetAll(p.Name);
        }
        catch (Exception) { }

        // Keeps only versions with a distribution compatible under the StrictVersion setting.
        versions = versions.Where(v => v.Distributions.Any(d => d.IsCompatible(StrictVersion))).ToArray();
        if (versions.Length == 0 && p._latest_version != null)
          versions = [p._latest_version];

        if (versions.Length > 0)
          p.Name = versions[0].Name; // make sure we use a valid name and not one from a file path

        // The package's own Version is passed as the installed version, so the release filter
        // always lets these packages through.
        var package = new PackageInformation(p, versions, null, IncludePrereleases, p.Version);
        // Attempt to get icon from the installed files first, then fetch from source, then fall back to a stock icon
        package.Icon = GetInstalledIcon(package.LatestVersion) ??
                       await GetIcon(package.LatestVersion) ??
                       GetTempIcon(p.Name, package.LatestVersion?.Description);
        packages.Add(package);
      }
      return packages;
    }

    /// <summary>
    /// Shared by every online search of this view model; each new search cancels the previous
    /// token.
    /// </summary>
    CancellationTokenSource _cts;
    internal Task OnlinePackagesTask(string search)
    {
      if (_cts != null) // cancel any pending search
        _cts.Cancel();
      _cts = new CancellationTokenSource();
      return OnlinePackagesTask(search, _cts.Token);
    }

    Task OnlinePackagesTask(string search, CancellationToken ct)
    {
      // Only a null search falls back to the current SearchTerm; an empty string fetches every
      // package.
      var current_search = search ?? SearchTerm;
      return OnlinePackagesTask(current_search, 100, ct);
    }

    async Task OnlinePackagesTask(string search, int perPage, CancellationToken ct)
    {
      _stopwatch = new Stopwatch();
      _stopwatch.Start();
      // Clears the list and selection before fetching, so a cancelled search leaves an empty list
      // rather than stale results.
      Application.Instance.Invoke(() =>
      {
        Spin = true;
        OnlinePackagesFilterCollection.Clear();
        OnlineSelectedPackage = null;
      });
      IEnumerable<Package> yackages;
      try
      {
        // A blank search lists every package from the sources; anything else goes through the
        // search endpoint.
        yackages = string.IsNullOrWhiteSpace(search)
          ? await _yak.Package.GetAll()
          : await _yak.Search(search);
        yackages = yackages?.Where(p => !_ignored_packages.Contains(p.Name)).ToList();
      }
      catch (Exception ex)
      {
        HostUtils.ExceptionReport(ex);
        Application.Instance.Invoke(() =>
        {
          ErrorMessage = $"{Localization.LocalizeString("Failed to fetch packages from source(s)", 2208)}: \"{Sources}\"\n\n{ex.Message}\n\n{Localization.LocalizeString("Are you sure there's a package server/folder here?", 2209)}";
          Spin = false;
        });
        return;
      }

      if (yackages != null)
      {
        //each page is handled separately, in order to stream the new packages to the UI
        int total = yackages.Count();
        // With 250 results and perPage 100, only the first 100 are turned into PackageInformation
        // because of the break below; the rest are never requested.
        for (var i = 0; i < total; i += perPage)
        {
          IEnumerable<PackageInformation> packages;
          try
          {
            packages = await GetOnlinePackages(yackages.Skip(i).Take(perPage));
          }
          catch (Exception ex)
          {
            // A failure after cancellation is dropped silently, because a newer search has taken
            // over the list and spinner.
            if (ct.IsCancellationRequested)
              return;
            Application.Instance.Invoke(() =>
            {
              ErrorMessage = $"{Localization.LocalizeString("Failed to fetch packages from source(s)", 2208)}: \"{Sources}\"\n\n{ex.Message}";
              Spin = false;
            });
            return;
          }
          // Checked after the await, so a search that was superseded while fetching adds nothing
          // to the list.
          if (ct.IsCancellationRequested)
            return;
          Application.Instance.Invoke(() =>
          {
            // Drops packages with no compatible version (null) and prerelease-only packages,
            // unless they are installed or prereleases are shown.
            OnlinePackagesFilterCollection.AddRange(packages.Where(p => p != null && p.HasVersions && (p.HasAReleaseVersion || p.IsInstalled || IncludePrereleases)));
            if (OnlineSelectedPackage == null)
              OnlineSelectedPackage = OnlinePackagesFilterCollection.FirstOrDefault();
          });
          // Icons load after the list is shown and stop once this search's token is cancelled.
          _ = Task.Run(async () => await GetIconsAsync(packages, ct)); // get icons in the background
          break;// only display the first page right away, to avoid getting a second page, unless the user asks for it
        }
      }
      // Also reached when the source returned null. Paths that return early after cancellation
      // leave the spinner to the newer search.
      Application.Instance.Invoke(() => Spin = false);
    }

    /// <summary>
    /// All lookups run at once. If any throws, awaiting WhenAll throws, and the caller reports the
    /// whole page as failed.
    /// </summary>
    async Task<IEnumerable<PackageInformation>> GetOnlinePackages(IEnumerable<Package> yackages)
    {
      var tasks = new List<Task<PackageInformation>>();
      foreach (var package in yackages)
        tasks.Add(GetPackageInformation(package));

      return await Task.WhenAll(tasks);
    }

    /// <summary>
    /// A cache hit returns the same instance and updates its prerelease setting on the UI thread; a
    /// cached null is returned as is.
    /// </summary>
    async Task<PackageInformation> GetPackageInformation(Package p)
    {
      if (_cache.TryGetValue(p.Name.ToLowerInvariant(), out PackageInformation pi))
      {
        if (pi != null)
          Application.Instance.Invoke(() => pi.IncludePrereleases = IncludePrereleases);
        return pi;
      }

      PackageInformation package;
      // When the listing already carries a latest version, no per-package version request is made.
      if (p._latest_version != null)
      {
        package = new PackageInformation(p, new[] { p._latest_version }, null, IncludePrereleases, null);
      }
      else
      {
        Yak.Version[] versions = [];
        try
        {
          versions = await _yak.Version.GetAll(p.Name);
        }
        catch (Exception ex)
        {
          // Every branch rethrows. Server errors (status above 499) and I/O errors skip the
          // report; other errors are reported first.
          if (ex is ApiException apiException && apiException.StatusCode > 499) throw;
          if (ex is IOException) throw;
          HostUtils.ExceptionReport("PackageManager", ex);
          throw;
        }

        versions = versions.Where(v => v.Distributions.Any(d => d.IsCompatible(StrictVersion))).ToArray();

        // Nothing compatible: the name is cached as null so later searches skip the request.
        if (versions.Length < 1)
        {
          _cache.TryAdd(p.Name.ToLowerInvariant(), null);
          return null;
        }

        package = new PackageInformation(p, versions, null, IncludePrereleases, null);
      }
      package.Icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.RhpFilePng, new Size(32, 32));
      package.InstalledVersion = _installed.FirstOrDefault(i => i.Name.Equals(package.Name, StringComparison.OrdinalIgnoreCase))?.Version;
      // TryAdd keeps the first entry if concurrent lookups race on a name, so the returned package
      // may differ from the cached one.
      _cache.TryAdd(p.Name.ToLowerInvariant(), package);
      return package;
    }

    /// <summary>
    /// Icons are fetched one at a time. A failure skips that package, and each icon is applied on
    /// the UI thread.
    /// </summary>
    async Task GetIconsAsync(IEnumerable<PackageInformation> packages, CancellationToken ct)
    {
      foreach (var p in packages)
      {
        if (ct.IsCancellationRequested)
          return;
        Icon icon;
        try
        {
          icon = await GetIcon(p.LatestVersion); // Get Icon for Package Version
        }
        catch
        {
          continue;
        }
        if (icon != null)
          Application.Instance.Invoke(() => p.Icon = icon);
      }
    }
    /// <summary>
    /// Asks the source only when the version declares an icon. It returns null on any failure;
    /// missing-icon style errors are only logged, not reported.
    /// </summary>
    private async Task<Icon> GetIcon(Yak.Version ver)
    {
      if (ver == null)
        return null;
      if (!string.IsNullOrEmpty(ver.IconUrl) || !string.IsNullOrWhiteSpace(ver.Icon))
      {
        try
        {
          var iconStream = await _yak.Version.GetIconAsStream(ver.Name, ver.Number);
          if (iconStream != null)
            return new Icon(iconStream);
        }
        catch (Exception ex)
        {
          // Log the actual error with version details for debugging
          HostUtils.DebugString($"PackageManager: Error fetching icon for {ver.Name} ({ver.Number})");
          HostUtils.DebugString(ex.Message ?? "");
          // Avoid reporting as exception for common missing icon cases
          if (ex is not YakException && ex is not FileNotFoundException && ex is not NotSupportedException)
            HostUtils.ExceptionReport("PackageManager.Icon", ex);
        }
      }
      return null;
    }
    
    /// <summary>
    /// The icon path is resolved relative to the version's install folder. The Icon is built before
    /// the stream is disposed, and any error yields null.
    /// </summary>
    private Icon GetInstalledIcon(Yak.Version ver)
    {
      if (ver == null || string.IsNullOrWhiteSpace(ver.Icon) || string.IsNullOrEmpty(ver.InstallPath))
        return null;
      try
      {
        var iconFilePath = System.IO.Path.Combine(ver.InstallPath, ver.Icon);
        if (!System.IO.File.Exists(iconFilePath))
          return null;
        using (var fs = System.IO.File.OpenRead(iconFilePath))
        {
          return new Icon(fs);
        }
      }
      catch (Exception ex)
      {
        HostUtils.DebugString($"PackageManager: Error loading installed icon for {ver.Name}: {ex.Message}");
      }
      return null;
    }

    /// <summary>
    /// Updates the list of packages if a new versions has just been installed
    /// </summary>
    /// <param name="name">package name</param>
    /// <param name="newly_installed_version">new version number</param>
    public void UpdateNewlyInstalledPackage(string name, string newly_installed_version)
    {
      var installedPackage = OnlinePackagesFilterCollection.FirstOrDefault(p => p.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
      if (installedPackage != null)
      {
        installedPackage.InstalledVersion = newly_installed_version;
      }

      var existingInstalled = InstalledPackagesFilterCollection.FirstOrDefault(p => p.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
      if (existingInstalled != null)
      {
        existingInstalled.InstalledVersion = newly_installed_version;
      }
      else
      {
        // Add to installed packages collection
        if (installedPackage != null)
          InstalledPackagesFilterCollection.Add(installedPackage);
      }
    }

    /// <summary>
    /// Clears the installed version in the online list and removes the entry from the installed
    /// list, matching names case-insensitively.
    /// </summary>
    public void UpdateUninstalledPackage(string name)
    {
      var uninstallPackage = OnlinePackagesFilterCollection.FirstOrDefault(p => p.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
      if (uninstallPackage != null)
        uninstallPackage.InstalledVersion = null;
      var existingInstalled = InstalledPackagesFilterCollection.FirstOrDefault(p => p.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
      if (existingInstalled != null)
        InstalledPackagesFilterCollection.Remove(existingInstalled);
    }


    /// <summary>
    /// Loads an embedded resource from this assembly on the first request and serves later requests
    /// from _tempIconCache.
    /// </summary>
    private Icon GetStockIcon(string resourceName)
    {
      if (_tempIconCache.TryGetValue(resourceName, out var icon))
        return icon;
      icon = Icon.FromResource(resourceName, GetType().Assembly);
      _tempIconCache[resourceName] = icon;
      return icon;
    }

    /// <summary>
    /// Starts from the generic plug-in icon, and the first matching rule wins. Early checks are
    /// case-sensitive and later ones lowercase the name; for example "GhTools" matches none before
    /// the StartsWith("Gh") rule and gets the Grasshopper icon.
    /// </summary>
    private Icon GetTempIcon(string packagename, string description)
    {
      var icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.RhpFilePng, new Size(32, 32));
      if (packagename.Contains("plankton"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Plankton32Png, new Size(32, 32));
      else if (packagename.Contains("kangaroo"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Kangaroo32Png, new Size(32, 32));
      else if (packagename.Contains("metahopper"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Metahopper32Png, new Size(32, 32));
      else if (packagename.Contains("iris"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Iris32Png, new Size(32, 32));
      else if (packagename.Contains("imaging"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.ImagingLibrary32Png, new Size(32, 32));
      else if (packagename.Contains("Weaver"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Weaverbird32Png, new Size(32, 32));
      else if (packagename.Contains("GhShaderNodes"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.PmShaderGraphPng, new Size(32, 32));
      else if (packagename.Contains("samplepy"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Gha32Png, new Size(32, 32));
      else if (packagename.StartsWith("Gh"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Gha32Png, new Size(32, 32));
      else if (packagename.ToLowerInvariant().Contains("icosphere"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.PmIcosphere32Png, new Size(32, 32));
      else if (packagename.ToLower().Contains("colorpicker"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.PmColorpickerIco, new Size(32, 32));
      else if (packagename.ToLower().Contains("waterman"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.PmWaterman32Png, new Size(32, 32));
      else if (packagename.ToLower().Contains("paneling"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.PmPanelingtools32Png, new Size(32, 32));
      else if (packagename.ToLower().Contains("polyhedra"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.PmPolyhedraIco, new Size(32, 32));
      else if (packagename.ToLower().Contains("rhinofile"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.x3dmFileIco, new Size(32, 32));
      else if (description != null && description.ToLower().Contains("grasshop"))
        icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Gha32Png, new Size(32, 32));

      // The description is consulted only when no name rule matched.
      return icon;
    }
  }
}
