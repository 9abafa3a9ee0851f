/*
 * Shows one package's details through bindings to a PackageInformation data context and installs
 * the chosen version with the package client. The Install handler takes the package from the
 * button's data context and looks two parents up for a package manager view model. When that view
 * model is found it supplies the source and is told about the install; otherwise the default API
 * address is used. Progress text from the client is marshalled to the UI thread into a label that
 * is cleared whenever the data context changes.
 */
using System;
using System.Diagnostics;

using Eto.Drawing;
using Eto.Forms;

using Rhino;
using Rhino.UI;
using Rhino.Resources;

using Yak;
using Commands.ViewModels;
using Rhino.Runtime;

namespace Commands.UI
{
  /// <summary>
  /// Details panel for one package of the package sources, driven by its PackageInformation data
  /// context; choosing a version and pressing Install installs that version.
  /// </summary>
  class OnlinePackagesSidePanel : Panel
  {
    public OnlinePackagesSidePanel()
    {
      // Clears progress text left over from an earlier install whenever the panel is pointed at
      // another package.
      DataContextChanged += (sender, e) => Progresslabel.Text = string.Empty;
      var packageName = new Label();
      packageName.BindDataContext(c => c.Text, (PackageInformation m) => m.Name);
      var packageUrl = new LinkButton();
      packageUrl.BindDataContext(c => c.Text, (PackageInformation m) => m.Url);
      packageUrl.Click += delegate {
        // Only addresses the package information takes as navigable (http or https) are opened.
        if (PackageInformation.TryGetNavigableUrl(packageUrl.Text, out var url))
          Process.Start(url);
      };
      var packageAuthor = new Label();
      packageAuthor.BindDataContext(c => c.Text, (PackageInformation m) => m.Authors);
      var packageDate = new Label();
      packageDate.BindDataContext(c => c.Text, (PackageInformation m) => m.UpdatedAt);
      var packageDownloads = new Label();
      // Formats the count with group separators and no decimals, for example 1234567 as
      // "1,234,567" in an English culture.
      packageDownloads.BindDataContext(c => c.Text, (PackageInformation m) => $"{m.DownloadCount:N0}");

      var packageDescription = new TextArea { Wrap = true, ReadOnly = true };
      packageDescription.BindDataContext(c => c.Text, (PackageInformation m) => m.Description);

      var packageVersions = new DropDown();
      packageVersions.BindDataContext(c => c.DataStore, (PackageInformation m) => m.Versions);
      // Keeps the view model's DropDownIndex in step with the chosen version, which the install
      // reads back as SelectedVersion.
      packageVersions.SelectedIndexBinding.BindDataContext((PackageInformation m) => m.DropDownIndex);
      packageVersions.BindDataContext(c => c.Enabled, (PackageInformation m) => m.HasVersions);

      Progresslabel = new Label();
      // Progress<T> posts to the synchronization context captured when it is created, if there is
      // one; the Invoke makes sure the label is set on the UI thread either way.
      var progress_handler = new Progress<string>(value => {
        Application.Instance.Invoke(() => Progresslabel.Text = value);
      });

      var buttonInstall = new Button { Text = Localization.LocalizeString("Install", 2178) };
      // Nothing to download for a package without versions or one that is only installed locally.
      buttonInstall.BindDataContext(c => c.Enabled, (PackageInformation m) => m.CanInstall);
      buttonInstall.Click += async (sender, e) =>
      {
        // The button inherits the panel's data context, so this is the package shown at the moment
        // of the click; without one, nothing is installed.
        var package = (sender as BindableWidget)?.DataContext as PackageInformation;
        if (package == null)
          return;
        // When the panel sits two levels inside the package manager layout, that view model
        // supplies the source; otherwise pmvm is null and the client's default API address is
        // used.
        var pmvm = this.Parent?.Parent?.DataContext as PackageManagerViewModel;
        var source = pmvm != null ? pmvm.Source : YakClient.YakApiUrl;
        var yakClient = new YakClient(new ProductHeaderValue("rhino_package_manager"), source) { PackageFolder = HostUtils.AutoInstallPlugInFolder(true) };
        try
        {
          // Only ApiException is caught: it is shown as a warning and nothing is marked installed.
          // Any other exception leaves this async handler unhandled.
          await yakClient.Install(package.Name, package.SelectedVersion, progress_handler);
        }
        catch (ApiException ex)
        {
          MessageBox.Show(this, ex.Message, MessageBoxType.Warning);
          return;
        }
        // Reached only after a successful install. The plug-in-wide restart flag is set first,
        // then the package records the installed version number, which is null when no version is
        // selected.
        CommandsPlugIn.PackageManagerApplicationRestartRequired = true;
        package.InstalledVersion = package.SelectedVersion?.Number;
        // Without a package manager view model, only the package and the plug-in flag are updated.
        if (pmvm == null)
          return;
        pmvm.GlobalRestartRequired = true;
        pmvm.UpdateNewlyInstalledPackage(package.Name, package.SelectedVersion?.Number);
      };

      // One bold, extra-large font shared by every caption label.
      var font1 = EtoFonts.GetUiFont(Rhino.UI.Fonts.Style.Bold, Rhino.UI.Fonts.Size.ExtraLarge);
      Content = new TableLayout
      {
        Rows =
        {
          new TableLayout
          {
            Padding = 5,
            Spacing = new Size(5, 5),
            Rows =
            {
              new TableRow(new Label { Text = Localization.LocalizeString("Name:", 1497), Font = font1 }, packageName),
              new TableRow(new Label { Text = Localization.LocalizeString("Author:", 1544), Font = font1 }, packageAuthor),
              new TableRow(new Label { Text = Localization.LocalizeString("Version:", 1494), Font = font1 }, TableLayout.AutoSized(packageVersions)),
              new TableRow(new Label { Text = Localization.LocalizeString("Updated: ", 1754), Font = font1 }, packageDate),
              new TableRow(new Label { Text = Localization.LocalizeString("Downloads", 2072), Font = font1 }, packageDownloads),
              new TableRow(new Label { Text = Localization.LocalizeString("Url:", 1755), Font = font1 }, packageUrl),
            }
          },
          new TableRow(new TableLayout
          {
            Padding = 5,
            Spacing = new Size(5, 5),
            Rows =
            {
              new Label { Text = Localization.LocalizeString("Description:", 1756), Font = font1 },
              new TableRow(packageDescription) { ScaleHeight = true }
            }
          }) { ScaleHeight = true },
          new StackLayout
          {
            Orientation = Orientation.Vertical,
            Padding = 5,
            Spacing = 5,
            HorizontalContentAlignment = HorizontalAlignment.Right,
            Items = { new StackLayoutItem(Progresslabel, HorizontalAlignment.Left, false), new StackLayoutItem(buttonInstall, VerticalAlignment.Bottom, true) }
          }
        },
      };
    }

    /// <summary>
    /// Set once in the constructor; the data context handler and the progress callback both write
    /// to it.
    /// </summary>
    private Label Progresslabel { get; }
  }
}
