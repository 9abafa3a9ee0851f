using System;
using System.ComponentModel;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto; // for Icons namespace
using Rhino.UI;
using Rhino.UI.Internal;
using Yak;
using Yak.Helpers;
using Icon = Eto.Drawing.Icon;

namespace Commands.ViewModels
{
    /// <summary>
    /// Composes the data and view model for package information
    /// </summary>
    internal class PackageInformation : ViewModel
    {
        private readonly Yak.Package _package;

        /// <summary>
        /// Versions, order from newest to oldest
        /// </summary>
        private readonly Yak.Version[] _versions;

        /// <summary>
        /// The newest (i.e. most up to date) version, that is also a 'Release' version. If all versions are prerelease, use _absolute_latest instead.
        /// </summary>
        private readonly Yak.Version _latest;

        /// <summary>
        /// The most recent (i.e. most up to date) version that is available. Could be a prerelease version.
        /// </summary>
        private readonly Yak.Version _absolute_latest;

        /// <summary>
        /// An image that is shown in the PackageInformation.Icon property, if this package is installed.
        /// </summary>
        private Icon _icon_installed = Icons.TryGet(ResourceIds.CheckmarkPng, new Eto.Drawing.Size(32, 32));

        /// <summary>
        /// An image that is shown in the PackageInformation.Icon property, if an update for this package is available
        /// </summary>
        private Icon _icon_update_available = Icons.TryGet(ResourceIds.PackageUpdatePng, new Eto.Drawing.Size(32, 32));

        /// <summary>
        /// The version that the user currently selected. This does not nesarily need to be the latest (or installed) version.
        /// </summary>
        private Yak.Version _selected_version;

        /// <summary>
        /// Backing field for the 'IncludePrereleases' public property
        /// </summary>
        private bool _include_prereleases;

        /// <summary>
        /// Expects versions ordered newest first; an empty array leaves both latest fields null,
        /// and Version, Description and SelectedVersion then return null.
        /// </summary>
        public PackageInformation(Yak.Package package, Yak.Version[] versions, Icon ico, bool showPre, string installedVersion = null)
        {
            _package = package;
            _versions = versions;
            _absolute_latest = versions.FirstOrDefault();
            // Falls back to the newest prerelease only when no release version exists, so _latest
            // is null only for an empty array.
            _latest = versions.FirstOrDefault(v => !v.Prerelease) ?? _absolute_latest;
            _include_prereleases = showPre;
            _installed_version = installedVersion;
            // A version string that fails to parse leaves _installed_version_number null, which
            // the filter treats as not a prerelease.
            if (installedVersion != null)
                VersionNumber.TryParse(installedVersion, out _installed_version_number);

            // The filter reads _include_prereleases and the installed version each time, so
            // Refresh must run after either changes.
            VersionsFilterCollection = new FilterCollection<Yak.Version>(versions) {
                Filter = VersionFilter
            };

            // Goes through the property setter so that bindings are notified of the package icon.
            Icon = ico;
            m_grasshopper_plugin = Icons.TryGet(ResourceIds.Gha32Png, new Eto.Drawing.Size(32, 32));
            // Disabled variants are grey copies of the same images, picked by the Rhino and
            // Grasshopper flags.
            m_grasshopper_plugin_disabled = BitmapHelpers.DesaturateImage(m_grasshopper_plugin);
            m_rhino_plugin = Icons.TryGet(ResourceIds.RhpFilePng, new Eto.Drawing.Size(32, 32));
            m_rhino_plugin_disabled = BitmapHelpers.DesaturateImage(m_rhino_plugin);
        }

        /// <summary>
        /// Returns true iff the given version should be shown in the given package information
        /// </summary>
        private bool VersionFilter(Yak.Version o)
        {
            // Allow if 'include prelease' is active
            if (_include_prereleases) return true;

            // Allow if the version is not a prerelease, or is the installed version
            if (!o.Prerelease || o.Number == _installed_version)
                return true;

            // Allow if currently installed version is a prerelease.
            return _installed_version_number != null && _installed_version_number.IsPrerelease;
        }

        public string Name => _package?.Name ?? string.Empty;

        /// <summary>
        /// Version that is shown in the InfoPanel.
        /// </summary>
        public string Version => _installed_version ?? (IncludePrereleases ? _absolute_latest?.Number : _latest?.Number);

        internal Yak.Version LatestVersion => _latest;

        public bool HasAReleaseVersion => _versions.Any(c => !c.Prerelease);

        /// <summary>
        /// Wraps versionNumberA.CompareTo(versionNumberB) so it will also compare empty version number strings correctly.
        /// </summary>
        private int CompareVersionNumbers(string a, string b)
        {
            // Null, empty or unparseable strings leave the parsed number null and count as lower
            // than any valid version.
            VersionNumber.TryParse(a, out var versionNumberA);
            VersionNumber.TryParse(b, out var versionNumberB);

            if (versionNumberA == null && versionNumberB == null)
                return 0;

            if (versionNumberA == null && versionNumberB != null)
            {
                // empty string is always smaller
                return -1;
            }

            if (versionNumberB == null && versionNumberA != null)
            {
                // empty string is always smaller
                return 1;
            }

            // With "1.0" installed and "1.2" offered this is negative, so UpdateAvailable is true.
            return versionNumberA.CompareTo(versionNumberB);
        }

        /// <summary>
        /// VersionUpdate falls back to the installed version when the filter shows nothing, which
        /// compares equal and reports no update.
        /// </summary>
        public bool UpdateAvailable => IsInstalled && HasVersions && CompareVersionNumbers(_installed_version, VersionUpdate) < 0;

        public bool HasVersions => _versions.Any();

        internal bool IsInstalled => !string.IsNullOrEmpty(_installed_version);

        /// <summary>
        /// True if there are versions and every one of them has a local install path
        /// </summary>
        public bool IsLocalOnly => _versions.Length > 0 && _versions.All(v => !string.IsNullOrEmpty(v.InstallPath));

        /// <summary>
        /// A package whose every version is a local install has nothing to download.
        /// </summary>
        public bool CanInstall => HasVersions && !IsLocalOnly;

        public int DownloadCount => _package.DownloadCount;

        public Icon Icon
        {
            get { return _icon; }
            set { SetProperty(value, ref _icon, nameof(Icon)); }
        }

        public Icon IconInstalled => IsInstalled ? _icon_installed : null;

        public Icon IconUpdate => UpdateAvailable ? _icon_update_available : null;

        /// <summary>
        /// <see cref="Yak.Version.Description"/>
        /// </summary>
        public string Description => LatestVersion?.Description;

        private Icon _icon;

        /// <summary>
        /// Installed version of the package
        /// </summary>
        public string InstalledVersion
        {
            get { return _installed_version; }
            set
            {
                SetProperty(value, ref _installed_version, nameof(InstalledVersion));
                // Parses before Reset so the filter sees the new installed number when it
                // refreshes.
                if (value != null)
                    VersionNumber.TryParse(value, out _installed_version_number);
                else
                    _installed_version_number = null;
                // Reset refilters and reselects the newest visible version, so any version the
                // user had chosen is replaced.
                Reset();
                RaisePropertyChanged(nameof(Version));
                RaisePropertyChanged(nameof(UpdateAvailable));
                RaisePropertyChanged(nameof(VersionUpdateColor));
                RaisePropertyChanged(nameof(VersionUpdate));
                RaisePropertyChanged(nameof(IconUpdate));
                RaisePropertyChanged(nameof(IconInstalled));
                RaisePropertyChanged(nameof(IsInstalled));
            }
        }
        private string _installed_version;

        /// <summary>
        /// The filtered list keeps the newest-first order, so its first entry is the newest version
        /// the filter allows.
        /// </summary>
        public string VersionUpdate => VersionsFilterCollection.FirstOrDefault()?.Number ?? _installed_version;

        private VersionNumber _installed_version_number;

        public string TruncatedDescription
        {
            get
            {
                if (Description == null) return string.Empty;

                const int TruncatedNumberOfCharacters = 75;
                var numberOfChars = TruncatedNumberOfCharacters;
                // The card layout has more room, so it allows four times as many characters: 300
                // instead of 75.
                var useCardLayout =
                    PersistentSettings.RhinoAppSettings.GetBool("PackageManagerCardUi", false);
                if (useCardLayout)
                    numberOfChars = TruncatedNumberOfCharacters * 4;

                var truncatedDescription = Description;
                // A 100-character description becomes its first 75 characters plus "...", 78 in
                // all.
                if (truncatedDescription?.Length > numberOfChars)
                    truncatedDescription = Description.Substring(0, numberOfChars) + "...";

                return truncatedDescription;
            }
        }

        public Yak.Version SelectedVersion
        {
            // Default to latest version if none has been selected
            get { return _selected_version ?? _latest; }
            set
            {
                // Assigning null while nothing is selected is skipped, and the getter still
                // returns _latest.
                if (_selected_version != value)
                {
                    SetProperty(value, ref _selected_version, nameof(SelectedVersion));
                    RaisePropertyChanged(nameof(DropDownIndex));
                    RaisePropertyChanged(nameof(Url));
                    RaisePropertyChanged(nameof(Authors));
                    RaisePropertyChanged(nameof(UpdatedAt));
                }
            }
        }

        /// <summary>
        /// The numbers of the versions the filter shows, newest first (the side panels' version drop-down).
        /// </summary>
        public System.Collections.Generic.List<string> Versions => VersionsFilterCollection.Select(v => v.Number).ToList();

        /// <summary>
        /// The place of the selected version in <see cref="Versions"/>; setting it selects the version there.
        /// </summary>
        public int DropDownIndex
        {
            get { return SelectedVersion == null ? -1 : Versions.IndexOf(SelectedVersion.Number); }
            set
            {
                if (value >= 0 && value < VersionsFilterCollection.Count)
                    SelectedVersion = VersionsFilterCollection[value];
            }
        }

        /// <summary>
        /// The selected version's home page.
        /// </summary>
        public string Url => SelectedVersion?.HomepageUrl;

        public string Authors => SelectedVersion?.Authors;

        /// <summary>
        /// When the selected version was published (or installed), as a date.
        /// </summary>
        public string UpdatedAt => SelectedVersion?.CreatedAt.ToShortDateString();

        /// <summary>
        /// The installed version is shown in the highlight colour while an update is available.
        /// </summary>
        public Eto.Drawing.Color VersionUpdateColor => UpdateAvailable ? Eto.Drawing.SystemColors.Highlight : Eto.Drawing.SystemColors.ControlText;

        public bool IncludePrereleases
        {
            get { return _include_prereleases; }
            set
            {
                // Reset must follow the assignment because the filter reads _include_prereleases.
                SetProperty(value, ref _include_prereleases, nameof(IncludePrereleases));
                Reset();
                RaisePropertyChanged(nameof(Version));
                RaisePropertyChanged(nameof(UpdateAvailable));
                RaisePropertyChanged(nameof(VersionUpdateColor));
                RaisePropertyChanged(nameof(VersionUpdate));
                RaisePropertyChanged(nameof(IconUpdate));
            }
        }

        public bool IsUrlValid
        {
            get { return TryGetNavigableUrl(SelectedVersion?.HomepageUrl, out _);}
        }

        public static bool TryGetNavigableUrl(string url, out string navigableUrl)
        {
            navigableUrl = null;

            if (string.IsNullOrWhiteSpace(url))
                return false;

            // Yak package metadata can contain legacy host-only values,
            // which are not valid absolute URIs by themselves.
            if (!Uri.TryCreate(url, UriKind.Absolute, out var absoluteUri) &&
                !Uri.TryCreate("https://" + url, UriKind.Absolute, out absoluteUri))
            {
                return false;
            }

            // Accepts only http and https, so schemes such as file or mailto are rejected.
            if (absoluteUri.Scheme != Uri.UriSchemeHttp && absoluteUri.Scheme != Uri.UriSchemeHttps)
                return false;

            navigableUrl = absoluteUri.AbsoluteUri;
            return true;
        }

        public FilterCollection<Yak.Version> VersionsFilterCollection { get; }

        public bool Windows
        {
            get { return m_windows; }
            set { SetProperty(value, ref m_windows, nameof(Windows)); }
        }

        public bool MacOs
        {
            get { return m_mac_os; }
            set { SetProperty(value, ref m_mac_os, nameof(MacOs)); }
        }

        public Eto.Drawing.Image WindowsLogo
        {
            get { return m_windows_logo; }
            set { SetProperty(value, ref m_windows_logo, nameof(WindowsLogo)); }
        }

        public Eto.Drawing.Image MacOSLogo
        {
            get { return m_mac_os_logo; }
            set { SetProperty(value, ref m_mac_os_logo, nameof(MacOSLogo)); }
        }

        public bool Rhino
        {
            get { return m_rhino; }
            set { SetProperty(value, ref m_rhino, nameof(Rhino)); }
        }

        public bool Grasshopper
        {
            get { return m_grasshopper; }
            set { SetProperty(value, ref m_grasshopper, nameof(Grasshopper)); }
        }

        public Eto.Drawing.Image RhinoPluginLogo => Rhino ? m_rhino_plugin : m_rhino_plugin_disabled;

        public Eto.Drawing.Image GrasshopperLogo => Grasshopper ? m_grasshopper_plugin : m_grasshopper_plugin_disabled;

        private bool m_rhino;
        private bool m_grasshopper;
        private bool m_windows;
        private bool m_mac_os;

        private Eto.Drawing.Image m_grasshopper_plugin;
        private Eto.Drawing.Image m_grasshopper_plugin_disabled;
        private Eto.Drawing.Image m_rhino_plugin;
        private Eto.Drawing.Image m_rhino_plugin_disabled;
        private Eto.Drawing.Image m_windows_logo;
        private Eto.Drawing.Image m_mac_os_logo;

        public VersionNumber[] VersionNumbers;

        internal void Reset()
        {
            VersionsFilterCollection.Refresh();
            RaisePropertyChanged(nameof(Versions));
            // With an empty filtered list this sets null, and SelectedVersion then returns
            // _latest.
            SelectedVersion = VersionsFilterCollection.FirstOrDefault();
        }
    }
}
