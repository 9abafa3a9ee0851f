/*
 * Details view for one installed package. Every label, the description, the version drop-down and
 * the update button are bound to a PackageInformation DataContext, so assigning a new DataContext
 * refreshes the whole view. The update button installs the selected version through a YakClient
 * and shows progress text in a label on the UI thread. After a successful install it marks a
 * restart as needed on the plug-in and on the grandparent's PackageManagerViewModel. Changing the
 * DataContext clears any progress text left from the previous package.
 */
using System;
using System.Diagnostics;

using Eto.Drawing;
using Eto.Forms;

using Rhino;
using Rhino.Resources;
using Rhino.UI;

using Yak;
using Commands.ViewModels;
using Rhino.Runtime;

namespace Commands.UI
{
  class InstalledPackagesSidePanel : Panel
  {
    public InstalledPackagesSidePanel()
    {
      // Clears the progress label whenever the bound package changes.
      DataContextChanged += InstalledPackagesSidePanel_DataContextChanged; ;
      var packageName = new Label();
      packageName.BindDataContext(c => c.Text, (PackageInformation m) => m.Name);
      var packageUrl = new LinkButton();
      packageUrl.BindDataContext(c => c.Text, (PackageInformation m) => m.Url);
      packageUrl.Click += delegate {
        Uri uri;
        // Opens the link only if the text parses as an absolute http or https URI; empty or other
        // text is ignored.
        if (!String.IsNullOrEmpty(packageUrl.Text)
            && Uri.TryCreate(packageUrl.Text, UriKind.Absolute, out uri)
            && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps))
          Process.Start(packageUrl.Text);
      };
      var packageAuthor = new Label();
      packageAuthor.BindDataContext(c => c.Text, (PackageInformation m) => m.Authors);
      var packageDate = new Label();
      packageDate.BindDataContext(c => c.Text, (PackageInformation m) => m.UpdatedAt);

      var packageDescription = new TextArea();
      packageDescription.BindDataContext(c => c.Text, (PackageInformation m) => m.Description);
      packageDescription.Wrap = true;
      packageDescription.ReadOnly = true;

      var packageVersion = new Label();
      packageVersion.BindDataContext(c => c.Text, (PackageInformation m) => m.Version);
      // The version text and the "update available" note share VersionUpdateColor, and the note is
      // visible only while UpdateAvailable is true.
      packageVersion.BindDataContext(c => c.TextColor, (PackageInformation m) => m.VersionUpdateColor);
      var newVersionAvailable = new Label { Text = Localization.LocalizeString(" update available", 1753) };
      newVersionAvailable.BindDataContext(c => c.TextColor, (PackageInformation m) => m.VersionUpdateColor);
      newVersionAvailable.BindDataContext(c => c.Visible, (PackageInformation m) => m.UpdateAvailable);
      var packageVersions = new DropDown();
      packageVersions.BindDataContext(c => c.DataStore, (PackageInformation m) => m.Versions);
      // The drop-down lists Versions, follows DropDownIndex for its selection, and is disabled
      // when HasVersions is false.
      packageVersions.SelectedIndexBinding.BindDataContext((PackageInformation m) => m.DropDownIndex);
      packageVersions.BindDataContext(c => c.Enabled, (PackageInformation m) => m.HasVersions);

      Progresslabel = new Label();

      // Install progress can be reported off the UI thread, so Invoke moves each label update onto
      // it.
      var progress_handler = new Progress<string>(value => {
        Application.Instance.Invoke(() => Progresslabel.Text = value);
      });

      var buttonUpdate = new Button
      {
        Text = Localization.LocalizeString("Update", 1543) 
      };
      // Enabled only while the bound package has at least one version.
      buttonUpdate.BindDataContext(c => c.Enabled, (PackageInformation m) => m.Versions.Count > 0);
      buttonUpdate.Click += async (object sender, EventArgs e) =>
      {
        var button = sender as Button;
        // The package comes from the button's DataContext, which it inherits from this panel; if
        // there is none, the click does nothing.
        var package = button?.DataContext as PackageInformation;
        if (package == null)
          return;
        // The view model is looked up two levels up the control tree. If it is absent, the install
        // uses the default Yak API URL and no restart flags are set.
        var pmvm = this.Parent?.Parent?.DataContext as PackageManagerViewModel;
        var source = pmvm != null ? pmvm.Source : YakClient.YakApiUrl;
        // Packages are installed into Rhino's auto-install plug-in folder.
        var yakClient = new YakClient(new ProductHeaderValue("rhino_package_manager"), source) { PackageFolder = HostUtils.AutoInstallPlugInFolder(true)};
        // Only ApiException is caught: it is shown as a warning and ends the handler before any
        // restart flag is set. Other exceptions escape the async handler.
        try
        {
          await yakClient.Install(package.Name, package.SelectedVersion, progress_handler);
        }
        catch (ApiException ex)
        {
          MessageBox.Show(this, ex.Message, MessageBoxType.Warning);
                    return;
        }
        if (pmvm == null)
          return;
        // A successful install marks a restart as required both for the whole plug-in and on the
        // view model.
        CommandsPlugIn.PackageManagerApplicationRestartRequired = true;
        pmvm.GlobalRestartRequired = true;
      };
      // Bold, extra-large UI font used for every field caption.
      var font1 = EtoFonts.GetUiFont(Rhino.UI.Fonts.Style.Bold, Rhino.UI.Fonts.Size.ExtraLarge);
      // Three rows: a grid of fields, the description row that takes the spare height, and a
      // bottom strip with the progress text and the right-aligned update button.
      this.Content = new TableLayout
      {
        Rows =
        {
          new TableRow(new TableCell
          (
            new TableLayout
            {
              Padding = 5,
              Spacing = new Size(5, 5),
              Rows =
              {
                new TableRow(new Label { Text = Localization.LocalizeString("Name:", 1497), Font = font1 }, packageName),
                new TableRow(new Label { Text = Localization.LocalizeString("Author:", 1544), Font = font1 }, packageAuthor),
                new TableRow(
                  new Label { Text = Localization.LocalizeString("Installed:", 1499), Font = font1 },
                  new TableCell( new TableLayout(new TableRow(new TableCell(packageVersion), new TableCell(newVersionAvailable))))),
                new TableRow(new Label { Text = Localization.LocalizeString("Version:", 1494), Font = font1 }, TableLayout.AutoSized(packageVersions)),
                new TableRow(new Label { Text = Localization.LocalizeString("Updated: ", 1754), Font = font1 }, packageDate),
                new TableRow(new Label { Text = Localization.LocalizeString("Url:", 1755), Font = font1 }, packageUrl),
              }
            }
          )),
          new TableRow(new TableCell
          (
            new TableLayout
            {
              Padding = 5,
              Spacing = new Size(5, 5),
              Rows =
              {
                new Label { Text = Localization.LocalizeString("Description:", 1756), Font = font1 },
                new TableRow(new TableCell(packageDescription)) { ScaleHeight = true}
              }
            }
          )) {ScaleHeight = true},
          new TableRow(new TableCell
          (
            new StackLayout
            {
              Orientation = Orientation.Vertical,
              Padding = 5,
              Spacing = 5,
              HorizontalContentAlignment = HorizontalAlignment.Right,
              Items = { new StackLayoutItem(Progresslabel, HorizontalAlignment.Left, false), new StackLayoutItem(buttonUpdate, VerticalAlignment.Bottom, true)}
            }
          ))
        },
      };
    }

    private void InstalledPackagesSidePanel_DataContextChanged(object sender, EventArgs e)
    {
      Progresslabel.Text = string.Empty;

    }

    /// <summary>
    /// Set once in the constructor and used by both the progress handler and the DataContext
    /// handler.
    /// </summary>
    private Label Progresslabel { get; }
  }
}
