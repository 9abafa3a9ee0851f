/*
 * Builds the modal Package Manager dialog, where a user searches online packages, views installed
 * ones, and installs or uninstalls them through one shared PackageManagerViewModel. The view model
 * is the DataContext of the dialog and the tab control. Layouts, side panels and grid cells get
 * their data through Eto bindings: list layouts bind to the view model's filter collections and
 * selected packages, and info panels and grid cells rebind to a single PackageInformation. Typing
 * in an online search box restarts a 750 ms timer, and only when it elapses does a background
 * search run and the term get copied back to the view model on the UI thread. The Install and
 * Uninstall buttons open dialogs that call the view model's Yak client, set the restart flags and
 * tell the view model which package changed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.UI;
using Rhino.Commands;
using Rhino.Resources;
using Rhino.Runtime;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Yak;
using Commands.ViewModels;
using Rhino.UI.Internal;
using System.IO;
using System.Threading.Tasks;
using System.Threading;
using System.Diagnostics;
using System.Timers;
using Timer = System.Timers.Timer;
using Version = Yak.Version;

namespace Commands.UI
{
  /// <summary>
  /// Modal command dialog whose constructor builds the tabbed UI and shows itself, so constructing
  /// an instance blocks until the user closes the window.
  /// </summary>
  sealed class PackageManager : CommandDialog
  {
    /// <summary>
    /// Shared state for every tab and side panel; child controls reach it by inheriting DataContext
    /// rather than through this field.
    /// </summary>
    readonly PackageManagerViewModel m_pmvm;

    /// <summary>
    /// Each shorter overload passes its defaults into the full constructor: no search term and the
    /// Online tab first.
    /// </summary>
    public PackageManager(PersistentSettings settings) : this(settings, null) { }

    public PackageManager(PersistentSettings settings, string searchTerm) : this(settings, searchTerm, false) { }

    /// <summary>
    /// Moves keyboard focus to the first SearchBox found among the dialog's descendant controls
    /// once the window is visible, so the user can type at once.
    /// </summary>
    protected override void OnShown(EventArgs e)
    {
      base.OnShown(e);
      Children.OfType<SearchBox>().FirstOrDefault()?.Focus();
    }

    /// <summary>
    /// Builds the view model and UI and then shows the dialog modally. When no package sources are
    /// configured, it shows an error and returns before any view model or content exists.
    /// </summary>
    public PackageManager(PersistentSettings settings, string searchTerm, bool showInstalled)
    {
      if (string.IsNullOrWhiteSpace(PackageManagerSettings.Sources)) {
        MessageBox.Show("No package sources configured!", MessageBoxType.Error);
        Close(Result.Failure);
        return;
      }
      // The view model is created and populated before Body runs, so the layouts built there bind
      // against a context that already holds the search term and the initial results.
      m_pmvm = new PackageManagerViewModel(settings, searchTerm);
      DataContext = m_pmvm;
      // Binds the view model's ErrorMessage to this dialog's ErrorMessage property, whose setter
      // shows the error and closes the dialog.
      this.BindDataContext(c => c.ErrorMessage, (PackageManagerViewModel m) => m.ErrorMessage);
      m_pmvm.Populate(searchTerm, showInstalled);

      Title = Localization.LocalizeString("Package Manager", 1482);
      MinimumSize = new Size(800, 600);
      Size = new Size(800, 600);
      Resizable = true;
      SavePosition = true;
      Content = Body();
      // select the installed tab if the showInstalled was set to true
      if (showInstalled) ((TabControl)Content).SelectedIndex = 1;
      // ShowModal blocks here until the dialog closes, so the button changes below take effect
      // only after that.
      ShowModal(RhinoEtoApp.MainWindow);
      AbortButton.Text = Localization.LocalizeString("Close", 2070);
      DefaultButton.Visible = false;
    }

    /// <summary>
    /// Builds a two-page tab control, Online first and Installed second; the constructor relies on
    /// this order when it selects index 1 for showInstalled. The "PackageManagerCardUi" application
    /// setting, false by default, chooses the card layout for the Online page.
    /// </summary>
    Control Body()
    {
      var tabs = new TabControl
      {
        DataContext = m_pmvm
      };
      // Subscribed before any page is added, so adding the first page can already raise the
      // handler.
      tabs.SelectedIndexChanged += Tabs_SelectedIndexChanged;
      if (PersistentSettings.RhinoAppSettings.GetBool("PackageManagerCardUi", false))
      {
        var onlineCardLayout = new OnlineCardLayout(m_pmvm);
        tabs.Pages.Add(new TabPage
        {
          Padding = new Padding(10),
          Text = Localization.LocalizeString("Online", 1491),
          Content = onlineCardLayout
        });
        // Ready is set only after the page is attached and receives the inherited DataContext, so
        // checkbox changes made by the binding during attachment do not start a search.
        onlineCardLayout.Ready = true;

        tabs.Pages.Add(new TabPage
        {
          Padding = new Padding(10),
          Text = Localization.LocalizeString("Installed", 1492),
          Content = new InstalledLayout()
        });
      }
      else
      {
        var onlinelayout = new OnlineLayout(m_pmvm);
        tabs.Pages.Add(new TabPage
        {
          Padding = new Padding(10, 10),
          Text = Localization.LocalizeString("Online", 1491),
          Content = onlinelayout
        });
        onlinelayout.Ready = true;

        tabs.Pages.Add(new TabPage
        {
          Padding = new Padding(10, 10),
          Text = Localization.LocalizeString("Installed", 1492),
          Content = new InstalledLayout()
        });
      }

      return tabs;
    }

    /// <summary>
    /// Keeps tabs in sync when switching. The classic online tab takes the view model's current
    /// search term and searches again in the background. The Installed tab refreshes its filter
    /// collection. Any BaseLayout then selects its search text. The card layout matches neither
    /// case and is not a BaseLayout, so switching to it does nothing here.
    /// </summary>
    void Tabs_SelectedIndexChanged(object sender, EventArgs e)
    {
      var tabControl = sender as TabControl;
      if (tabControl == null) return;

      switch (tabControl.SelectedPage.Content)
      {
        case OnlineLayout ol:
          ol.SearchTerm = m_pmvm.SearchTerm; // Update the search text in the online tab to retain the search term.
          // The search runs on a thread-pool task so the tab switch does not wait on the network
          // request.
          Task.Run(() => ol.DoSearch());
          break;
        case InstalledLayout _:
          m_pmvm.InstalledPackagesFilterCollection.Refresh(); // Refresh the installed package to show the latest information.
          break;
      }
      if (tabControl.SelectedPage.Content is BaseLayout {} content) content.SelectText();
    }

    /// <summary>
    /// Target of a one-way binding from the view model. The getter always returns null, so only the
    /// setter matters: a non-empty value shows an error box owned by this dialog and closes it with
    /// a failure result, while null or empty is ignored.
    /// </summary>
    public string ErrorMessage
    {
      get { return null; }
      set
      {
        if (string.IsNullOrEmpty(value))
          return;
        // This DataBind is only triggered during a reset or when a yak error has occurred,
        // so we can show a modal and close the Package Manager if a value is set.
        MessageBox.Show(this, value, MessageBoxType.Error);
        Close(Result.Failure);
      }
    }

    /// <summary>
    /// Chooses which of the view model's selected-package properties a PackageInfoSidePanel binds
    /// to.
    /// </summary>
    internal enum SidePanelType { Online, Installed }


    /// <summary>
    /// Online tab in the classic look: grid bound to the online filter collection, with a debounced
    /// search box and a pre-release checkbox that triggers searches.
    /// </summary>
    class OnlineLayout : BaseLayout
    {
      readonly PackageManagerViewModel _pmvm;
      /// <summary>
      /// Debounce timer; each keystroke stops and restarts it, so a search fires 750 ms after the
      /// last change. AutoReset is left at its default, so DoSearch stops it explicitly.
      /// </summary>
      Timer _timer = new Timer(750) {Enabled = false};
      string _term;
      bool _ready;
      public OnlineLayout(PackageManagerViewModel pmvm) : base(new OnlineSidePanel())
      {
        _pmvm = pmvm;
        _gridview.BindDataContext(c => c.DataStore, (PackageManagerViewModel m) => m.OnlinePackagesFilterCollection);
        // Sets both the field and the box text. The TextChanged handler is attached after this, so
        // the initial value does not start the timer.
        SearchTerm = pmvm.SearchTerm;
        _searchbox.TextChanged += Search_box_TextChanged;
        _timer.Elapsed += Timer_elapsed;
        _prerelease.CheckedChanged += Prerelease_checkChanged;
        _gridview.SelectedItemBinding.BindDataContext((PackageManagerViewModel m) => m.OnlineSelectedPackage);
      }
      /// <summary>
      /// Setting the term also writes the search box, which raises TextChanged and restarts the
      /// debounce timer.
      /// </summary>
      public string SearchTerm
      {
        get { return _term; }
        set
        {
          _term = value;
          _searchbox.Text = value;
        }
      }

      /// <summary>
      /// Write-only gate for Prerelease_checkChanged; set by the dialog once the page has been
      /// attached.
      /// </summary>
      public bool Ready
      {
        set { _ready = value; }
      }

      /// <summary>
      /// Captures the text and restarts the 750 ms countdown. For example, typing "abc" within 750
      /// ms restarts it three times and leads to a single search for "abc".
      /// </summary>
      void Search_box_TextChanged(object sender, EventArgs e)
      {
        _term = _searchbox.Text;
        _timer.Stop();
        _timer.Start();
      }

      /// <summary>
      /// Runs on a timer thread, not the UI thread. The search is queued as a task, and the view
      /// model's SearchTerm is assigned through Application.Instance.Invoke because bound UI may
      /// react to the change.
      /// </summary>
      void Timer_elapsed(object sender, ElapsedEventArgs e)
      {
        Task.Run(() => DoSearch(_term));
        Application.Instance.Invoke(() => _pmvm.SearchTerm = _term);
      }

      /// <summary>
      /// Ignored until Ready is true; after that, toggling pre-releases re-runs the search with the
      /// last captured term.
      /// </summary>
      void Prerelease_checkChanged(object sender, EventArgs e)
      {
        if (_ready)
          Task.Run(() => DoSearch(_term));
      }

      /// <summary>
      /// Stops the timer first so a pending or repeating tick does not start a second search, then
      /// awaits the view model's online query for the given term.
      /// </summary>
      internal async Task DoSearch(string term = null)
      {
        _timer.Stop();
        await _pmvm.OnlinePackagesTask(term);
      }
    }

    /// <summary>
    /// Installed tab: its grid and selection bind to the installed collection, and its search box
    /// is two-way bound to the shared SearchTerm, so the Online tab can pick the term up when the
    /// user switches.
    /// </summary>
    class InstalledLayout : BaseLayout
    {
      public InstalledLayout() : base(new InstalledSidePanel())
      {
        _gridview.BindDataContext(c => c.DataStore, (PackageManagerViewModel m) => m.InstalledPackagesFilterCollection);
        _gridview.SelectedItemBinding.BindDataContext((PackageManagerViewModel m) => m.InstalledSelectedPackage);
        _searchbox.TextBinding.BindDataContext((PackageManagerViewModel m) => m.SearchTerm);
        _searchbox.TextChanged += Search_box_TextChanged;
        // Search box colours come from Rhino's paint settings, converted to Eto colours.
        _searchbox.BackgroundColor = AppearanceSettings.GetPaintColor(PaintColor.TextBoxNormal).ToEto();
        _searchbox.TextColor = AppearanceSettings.GetPaintColor(PaintColor.TextEnabled).ToEto();
      }

      /// <summary>
      /// The installed filter changes as the term changes, so after each edit the layout makes sure
      /// a row is selected or the side panel is cleared.
      /// </summary>
      void Search_box_TextChanged(object sender, EventArgs e)
      {
        EnsureSomethingIsSelected();
      }
    }

    /// <summary>
    /// Shared frame for both list tabs, built as three rows: a restart warning banner, a header
    /// with search box and spinner, and the main row with the package list and checkboxes on the
    /// left and the side panel on the right. Subclasses only add bindings and handlers to the
    /// protected controls.
    /// </summary>
    abstract class BaseLayout : TableLayout
    {
      protected readonly GridView _gridview;
      protected readonly SearchBox _searchbox;
      protected readonly CheckBox _prerelease;
      protected readonly CheckBox _autoupdate;
      readonly BaseSidePanel _sidepanel;

      public BaseLayout(BaseSidePanel sidePanel)
      {
        _sidepanel = sidePanel;
        var label_gui_restart = new Label {Text = Localization.LocalizeString("Changes detected that cannot be completed while Rhino is open. Please restart Rhino.", 2177), TextColor = Colors.Black};
        var image_rgui_restart = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Warning128128Png, new Size(16, 16));
        var image_gui_restart = new ImageView {Image = image_rgui_restart, Width = 16, Height = 16};
        var stack_gui_restart = new StackLayout
        {
          BackgroundColor = Colors.LightYellow,
          Orientation = Orientation.Horizontal,
          HorizontalContentAlignment = HorizontalAlignment.Stretch,
          Padding = 5,
          Spacing = 5,
          Items = {image_gui_restart, label_gui_restart}
        };
        // The banner shows only while the view model's GlobalRestartRequired is true; false is the
        // fallback when no value is available.
        stack_gui_restart.BindDataContext(c => c.Visible, (PackageManagerViewModel m) => m.GlobalRestartRequired, DualBindingMode.TwoWay, false);
        _gridview = new GridView {ShowHeader = false, AllowMultipleSelection = false};
        // A single headerless column whose cells are CustomGridCellPackageStackLayout instances,
        // each bound to one PackageInformation.
        _gridview.Columns.Add(new GridColumn {DataCell = CustomCell.Create<CustomGridCellPackageStackLayout>()});
        _gridview.Width = 435;
        _searchbox = new SearchBox {PlaceholderText = Localization.LocalizeString("Search", 1127), AutoSelectMode = AutoSelectMode.Always, TabIndex = 0};
        // Marks Enter as handled inside the search box, so the key stops there instead of going on
        // to the dialog.
        _searchbox.KeyDown += (sender, args) => { if (args.Key == Keys.Enter) args.Handled = true; };

        var spinner = new Spinner();
        // The spinner animates while the view model's Spin is true.
        spinner.BindDataContext(c => c.Enabled, (PackageManagerViewModel m) => m.Spin);
        var header = new TableLayout
        {
          Padding = 0,
          Spacing = new Size(10,10),
          Rows =
          {
            new TableRow(
              new TableCell { Control = _searchbox, ScaleWidth = true },
              new TableCell { Control = spinner, ScaleWidth = false }
              )
          }
        };

        _prerelease = new CheckBox
        {
          Text = Localization.LocalizeString("Include pre-releases", 1128),
        };
        _prerelease.BindDataContext(c => c.Checked, (PackageManagerViewModel m) => m.IncludePrereleases, DualBindingMode.TwoWay);

        _autoupdate = new CheckBox
        {
          Text = Localization.LocalizeString("Automatically update packages when Rhino starts", 2592),
        };
        _autoupdate.BindDataContext(c => c.Checked, (PackageManagerViewModel m) => m.AutoUpdate, DualBindingMode.TwoWay);

        var sp_main = new StackLayout { Spacing = 10};
        sp_main.Items.Add(new StackLayoutItem(_gridview, VerticalAlignment.Stretch, true));
        sp_main.Items.Add(new StackLayoutItem(_prerelease, false));
        sp_main.Items.Add(new StackLayoutItem(_autoupdate, false));
        var main = new TableLayout
        {
          Spacing = new Size(10,10),
          Rows =
          {
            new TableRow(
              // this is the package list and buttons
              new TableCell { Control = sp_main },
              // this is the right side info panel
              new TableCell { Control = _sidepanel, ScaleWidth = true }
            )
          }
        };

        Rows.Add(stack_gui_restart);
        Rows.Add(header);
        Rows.Add(main);
        Padding = 10;
        Spacing = new Size(10, 10);
      }
      /// <summary>
      /// Keeps the side panel consistent with the grid. An empty or missing data store forces the
      /// blank panel, and a non-empty store with no selection selects row 0, whose selection
      /// binding then fills the info panel.
      /// </summary>
      public void EnsureSomethingIsSelected()
      {
        if (_gridview?.DataStore == null || !_gridview.DataStore.Any())
        {
          ResetSidePanel(true /* forceClear */);
        }
        else if (!_gridview.SelectedRows.Any())
        {
          _gridview.SelectRow(0);
        }
      }
      /// <summary>
      /// The side panel shows "no results" when a clear is forced or nothing is selected; otherwise
      /// it rebuilds the info panel.
      /// </summary>
      public void ResetSidePanel(bool forceClear = false)
      {
        _sidepanel.NoResults = forceClear || _gridview.SelectedItem == null;
      }
      /// <summary>
      /// Empties the online collection of the view model reached through the grid's inherited
      /// DataContext; nothing happens if that context is not a PackageManagerViewModel.
      /// </summary>
      public void ClearGridView()
      {
        (_gridview.DataContext as PackageManagerViewModel)?.OnlinePackagesFilterCollection.Clear();
      }
      public void SelectText()
      {
        _searchbox.SelectAll();
      }
    }

    /// <summary>
    /// Detail view for one package. Its own DataContext is bound to the chosen selected package, so
    /// every child binding below resolves against a PackageInformation rather than the view model.
    /// </summary>
    internal class PackageInfoSidePanel : Panel
    {
      /// <summary>
      /// Bold subtitle font shared by all field captions made by MakeLabel.
      /// </summary>
      readonly Font _bf = EtoFonts.GetUiFont(Rhino.UI.Fonts.Style.Bold, Rhino.UI.Fonts.Size.Subtitle);

      public PackageInfoSidePanel(SidePanelType type)
      {
        switch (type)
        {
          case SidePanelType.Online:
            this.BindDataContext(c => c.DataContext, (PackageManagerViewModel m) => m.OnlineSelectedPackage);
            break;
          case SidePanelType.Installed:
            this.BindDataContext(c => c.DataContext, (PackageManagerViewModel m) => m.InstalledSelectedPackage);
            break;
          default:
            // Only Online and Installed are handled; any other enum value is rejected.
            throw new ArgumentException("Unexcpected side panel type", nameof(type));
        }
        // Any exception while building the panel is logged and reported, and the panel is left
        // without content instead of failing the dialog.
        try
        {
          var label_name = new Label { TextAlignment = TextAlignment.Left };
          label_name.BindDataContext(c => c.Text, (PackageInformation m) => m.Name);
          var label_author = new Label { TextAlignment = TextAlignment.Left };
          // The label text depends on SelectedVersion, so it changes when the user picks another
          // version in the dropdown.
          label_author.TextBinding.BindDataContext(Binding.Property((PackageInformation m) => m.SelectedVersion).Convert(r => r?.Authors.Replace("&", "&&"))); // AddIn names with "&&" are not showing the second "&".

          var link_homepage = new LinkButton();
          link_homepage.TextBinding.BindDataContext(Binding.Property((PackageInformation m) => m.SelectedVersion).Convert(r => r?.HomepageUrl));
          link_homepage.BindDataContext(c => c.Enabled, (PackageInformation m) => m.IsUrlValid);
          // Opens the link text with the shell's default handler, but only when TryGetNavigableUrl
          // accepts it and returns a usable URL.
          link_homepage.Click += (s, e) =>
          {
            if (PackageInformation.TryGetNavigableUrl(link_homepage.Text, out var navigableUrl))
              Process.Start(new ProcessStartInfo(navigableUrl) {UseShellExecute = true});
          };

          var label_datepublished = new Label { TextAlignment = TextAlignment.Left };
          // Long date format ("D") of the selected version's creation time; it stays blank when
          // there is no version or CreatedAt holds the default value.
          label_datepublished.TextBinding.BindDataContext(Binding.Property((PackageInformation m) => m.SelectedVersion).Convert(r => r != null && r.CreatedAt != default ? r.CreatedAt.ToString("D") : string.Empty));

          var text_description = new TextArea
          {
            BackgroundColor = Colors.Transparent,
            Wrap = true,
            ReadOnly = true
          };
          text_description.TextBinding.BindDataContext(Binding.Property((PackageInformation m) => m.SelectedVersion).Convert(r => r?.Description));

          var label_installed = new Label { TextAlignment = TextAlignment.Left };
          label_installed.BindDataContext(c => c.Text, (PackageInformation m) => m.InstalledVersion);

          var dd_versions = new DropDown();
          // The dropdown lists the package's filtered versions, shows each by its Number, and
          // writes the choice back to SelectedVersion; the labels bound to SelectedVersion update
          // from it.
          dd_versions.BindDataContext(c => c.DataStore, (PackageInformation m) => m.VersionsFilterCollection);
          dd_versions.ItemTextBinding = new DelegateBinding<Version, string>(r => r.Number);
          dd_versions.SelectedValueBinding.BindDataContext((PackageInformation m) => m.SelectedVersion);
          dd_versions.BindDataContext(c => c.Enabled, (PackageInformation m) => m.HasVersions);

          var download_button = new Button { Text = Localization.LocalizeString("Install", 2178) };
          download_button.BindDataContext(c => c.Enabled, (PackageInformation m) => m.CanInstall);
          download_button.Click += Install_Click;

          var remove_button = new Button { Text = Localization.LocalizeString("Uninstall", 724) };
          remove_button.BindDataContext(c => c.Enabled, (PackageInformation m) => m.IsInstalled);
          remove_button.Click += Uninstall_Click;

          // Only the Online panel has a download-count row; for Installed this stays null.
          TableRow row_downloads = null;
          if (type == SidePanelType.Online)
          {
            var label_downloadcount = new Label { TextAlignment = TextAlignment.Left };
            // Counts of zero or below show as blank rather than "0".
            label_downloadcount.TextBinding.BindDataContext(Binding.Property((PackageInformation m) => m.DownloadCount).Convert(r => r <= 0 ? null : r.ToString()));
            var label_desc_downloads = MakeLabel(Localization.LocalizeString("Downloads", 2072));
            row_downloads = new TableRow(label_desc_downloads, new TableCell {Control = label_downloadcount, ScaleWidth = true});
          }

          var tl_content = new TableLayout
          {
            Rows =
            {
              new TableRow
              {
                Cells =
                {
                  new TableLayout
                  {
                    Spacing = new Size(5, 5),
                    Rows =
                    {
                      new TableRow(MakeLabel(Localization.LocalizeString("Name", 2073)), new TableCell{Control=label_name, ScaleWidth=true}),
                      row_downloads,
                      new TableRow(MakeLabel(Localization.LocalizeString("Author", 2074)), new TableCell{Control=label_author, ScaleWidth=true}),
                      new TableRow(MakeLabel(Localization.LocalizeString("Installed", 2075)), new TableCell{Control=label_installed, ScaleWidth=true}),
                      new TableRow(MakeLabel(Localization.LocalizeString("Version", 2076)), TableLayout.AutoSized(dd_versions)),
                      new TableRow(MakeLabel(Localization.LocalizeString("Date published", 2077)), label_datepublished),
                      new TableRow(MakeLabel(Localization.LocalizeString("URL", 2078)), link_homepage)
                    }
                  }
                }
              },
              new TableRow
              {
                ScaleHeight = true,
                Cells =
                {
                  new TableLayout
                  {
                    Padding = new Padding(0, 5),
                    Spacing = new Size(5, 5),
                    Rows =
                    {
                      MakeLabel(Localization.LocalizeString("Description", 2079)),
                      new TableRow(
                        new TableCell
                        {
                          Control = text_description
                        }
                      ){ScaleHeight = true}
                    }
                  }
                }
              },
              new TableRow
              {
                Cells =
                {
                  new StackLayout
                  {
                    Orientation = Orientation.Vertical,
                    Padding = new Padding(0, 5, 0, 0),
                    Spacing = 5,
                    Items =
                    {
                      new StackLayoutItem(download_button, HorizontalAlignment.Right, false),
                      new StackLayoutItem(remove_button, HorizontalAlignment.Right, false)
                    }
                  }
                }
              }
            }
          };
          // The null download row still fills index 1 of the inner field table, so for the
          // Installed panel that entry is removed by position.
          if (row_downloads == null)
            (((TableLayout)tl_content.Rows[0].Cells[0].Control).Rows).RemoveAt(1);
          Content = tl_content;
        }
        catch (Exception ex)
        {
          HostUtils.DebugString("Exception caught during Package Manager PackageInfoSidePanel");
          HostUtils.ExceptionReport(ex);
        }
      }
      /// <summary>
      /// Makes a bold left-aligned caption with a colon appended; "Name" becomes "Name:".
      /// </summary>
      Label MakeLabel(string text)
      {
        var label = new Label { Text = text, Font = _bf, TextAlignment = TextAlignment.Left };
        label.Text += ":";
        return label;
      }

      /// <summary>
      /// The button inherits the selected PackageInformation as DataContext. The view model is read
      /// from the DataContext two parents up. If it is missing, the user gets a message and a
      /// report is filed; otherwise an install dialog opens modally over this window.
      /// </summary>
      void Install_Click(object sender, EventArgs e)
      {
        if (!(sender is Button button && button.DataContext is PackageInformation pi))
          return;

        if (!(this.Parent?.Parent?.DataContext is PackageManagerViewModel pmvm))
        {
          MessageBox.Show(Localization.LocalizeString("Something went wrong. Please close the Package Manager and try again.", 2071), MessageBoxType.Information);
          HostUtils.ExceptionReport(new InvalidOperationException("Variable pmvm should not be null"));
          return;
        }
        new InstallDialog(pmvm, pi).ShowModal(ParentWindow);
      }
      /// <summary>
      /// Same lookup as Install_Click, but opens the uninstall dialog.
      /// </summary>
      void Uninstall_Click(object sender, EventArgs e)
      {
        if (!(sender is Button button && button.DataContext is PackageInformation pi))
          return;

        if (!(this.Parent?.Parent?.DataContext is PackageManagerViewModel pmvm))
        {
         MessageBox.Show(Localization.LocalizeString("Something went wrong. Please close the Package Manager and try again.", 2071), MessageBoxType.Information);
         HostUtils.ExceptionReport(new InvalidOperationException("Variable pmvm should not be null"));
          return;
        }
        new UninstallDialog(pmvm, pi).ShowModal(ParentWindow);
      }
    }
    
    /// <summary>
    /// Side panel for the Online tab; its NoResults follows the view model's OnlineNoResults.
    /// </summary>
    class OnlineSidePanel : BaseSidePanel
    {
      public OnlineSidePanel()
      {
        _type = SidePanelType.Online;
        this.BindDataContext(c => c.NoResults, (PackageManagerViewModel m) => m.OnlineNoResults);
      }
    }
    /// <summary>
    /// Side panel for the Installed tab; its NoResults follows InstalledNoResults.
    /// </summary>
    class InstalledSidePanel : BaseSidePanel
    {
      public InstalledSidePanel()
      {
        _type = SidePanelType.Installed;
        this.BindDataContext(c => c.NoResults, (PackageManagerViewModel m) => m.InstalledNoResults);
      }
    }

    /// <summary>
    /// Swaps between an empty panel and a freshly built info panel each time NoResults is set;
    /// _type must be set by the subclass before the first set.
    /// </summary>
    abstract class BaseSidePanel : Panel
    {
      protected SidePanelType _type;
      /// <summary>
      /// Starts true, but Content stays unset until NoResults is first assigned.
      /// </summary>
      bool _no_results = true;
      public bool NoResults
      {
        get { return _no_results; }
        set
        {
          _no_results = value;
          ResetContent();
        }
      }
      protected virtual void ResetContent()
      {
        // A new PackageInfoSidePanel is built on every assignment of false, even if the value did
        // not change.
        Content = _no_results ? new Panel() : (Control)new PackageInfoSidePanel(_type);
      }
    }

    /// <summary>
    /// Row template for the classic package list: icon, name and truncated description on the left,
    /// and on the right the installed version and the update version, each with an icon.
    /// </summary>
    internal class CustomGridCellPackageStackLayout : StackLayout
    {
      public CustomGridCellPackageStackLayout()
      {
        var labelName = new Label { Font = EtoFonts.BoldHeadingFont, TextColor = AppearanceSettings.GetPaintColor(PaintColor.TextEnabled).ToEto() };
        labelName.BindDataContext(
          c => c.Text,
          (PackageInformation m) => m.Name);
        var labelDescription = new Label { Wrap = WrapMode.Word, TextColor = AppearanceSettings.GetPaintColor(PaintColor.TextEnabled).ToEto() };
        labelDescription.BindDataContext(
          c => c.Text,
          (PackageInformation m) => m.TruncatedDescription);
        var imageViewIcon = new ImageView { Height = 32, Width = 32 };
        imageViewIcon.BindDataContext(
          c => c.Image,
          (PackageInformation m) => m.Icon);
        var labelVersion = new Label() { TextAlignment = TextAlignment.Right, TextColor = AppearanceSettings.GetPaintColor(PaintColor.TextEnabled).ToEto() };
        labelVersion.TextBinding.BindDataContext(
          Binding.Property((PackageInformation m) => m.Version).Convert(r => $"v{r}"));
        var labelVersionUpdate = new Label
        {
          TextAlignment = TextAlignment.Right,
          TextColor = AppearanceSettings.GetPaintColor(PaintColor.TextEnabled).ToEto()
        };
        labelVersionUpdate.TextBinding.BindDataContext(
          Binding.Property((PackageInformation m) => m.VersionUpdate).Convert(r => $"v{r}"));
        // The update version label shows only while UpdateAvailable is true.
        labelVersionUpdate.BindDataContext(c => c.Visible, (PackageInformation m) => m.UpdateAvailable);
        var installedImage = new ImageView { Width = 16 };
        installedImage.BindDataContext(
          c => c.Image,
          (PackageInformation m) => m.IconInstalled);
        var updateImage = new ImageView { Width = 16 };
        updateImage.BindDataContext(
          c => c.Image,
          (PackageInformation m) => m.IconUpdate);
        var innerStackLayout = new StackLayout
        {
          Padding = 5,
          Items = { labelName, new StackLayoutItem(labelDescription, true) }
        };
        // The trailing null row is an empty row that takes any leftover height.
        var rightInfoTable = new TableLayout
        {
          Spacing = new Size(10, 5),
          Rows =
          {
            new TableRow(
              labelVersion,
              installedImage
            ),
            new TableRow(
              labelVersionUpdate,
              updateImage
            ),
            null
          }
        };
        Items.Add(imageViewIcon);
        Items.Add(new StackLayoutItem(innerStackLayout, true));
        Items.Add(rightInfoTable);
        Orientation = Orientation.Horizontal;
        Spacing = 5;
        Padding = 10;
        // Hack for OSX to make selections stand out more.
        Width = 410;
      }
    }

    /// <summary>
    /// Confirmation dialog that downloads and installs the selected version through the view
    /// model's Yak client. Its button and message texts are virtual so UninstallDialog can reuse
    /// the layout and progress area.
    /// </summary>
    class InstallDialog : Dialog<bool>
    {
      protected PackageManagerViewModel _pmvm;
      /// <summary>
      /// Kept beside the copied _name and _version; the install flow reads only those copies.
      /// </summary>
      PackageInformation _pi;
      protected string _name;
      protected string _version;

      public virtual string DefaultButtonText => Localization.LocalizeString("Install", 1485);
      public virtual string ActionMessage => Localization.LocalizeString("The following packages will be downloaded and installed:", 2179);
      public virtual string PackageText => _name + " (" + _version + ")";

      protected Button _default;
      Button _cancel;

      protected Control _progress_stack;
      protected Label _status;
      protected ProgressBar _progress;
      /// <summary>
      /// Created on each Install click so Cancel can abort the download in progress.
      /// </summary>
      CancellationTokenSource _cts;

      public InstallDialog(PackageManagerViewModel pmvm, PackageInformation pi)
      {
        _pmvm = pmvm;
        _pi = pi;
        // Name and version are copied before the virtual text properties are read below, because
        // overrides such as UninstallDialog.PackageText read _name during this base constructor.
        _name = pi.Name;
        // A null selected version leaves _version null, which appears as empty in PackageText,
        // e.g. "Foo ()".
        _version = pi.SelectedVersion?.Number;
        Title = Localization.LocalizeString("Package Manager", 1482);
        Width = 520;
        AutoSize = true;

        _default = new Button { Text = DefaultButtonText };
        _default.Click += Default_Click;
        _cancel = new Button { Text = Localization.LocalizeString("Cancel", 2161) };
        _cancel.Click += Abort_Click;
        _status = new Label { TextAlignment = TextAlignment.Left };
        _progress = new ProgressBar { Enabled = false, MaxValue = 100 };
        // Divider, status and progress bar stay hidden until an action starts.
        _progress_stack = new StackLayout
        {
          HorizontalContentAlignment = HorizontalAlignment.Stretch,
          Spacing = 5,
          Items = { new Divider(), _status, _progress },
          Visible = false
        };
        var content = new StackLayout
        {
          HorizontalContentAlignment = HorizontalAlignment.Stretch,
          Orientation = Orientation.Vertical,
          Spacing = 5,
          Padding = 10,
          Items =
          {
            new Label { Text = ActionMessage, TextAlignment = TextAlignment.Left },
            new Label { Text = PackageText, TextAlignment = TextAlignment.Left },
            _progress_stack,
            new StackLayoutItem {Control = null, Expand = true },
            new StackLayout
            {
              Orientation = Orientation.Horizontal,
              HorizontalContentAlignment = HorizontalAlignment.Right,
              Spacing = 5,
              Items = {  null,  _default, _cancel }
            }
          }
        };
        Content = content;
        DefaultButton = _default;
        AbortButton = _cancel;

        this.UseRhinoStyle();
      }

      /// <summary>
      /// Cancels a download in progress, if any, and closes; the awaited download then ends in
      /// TaskCanceledException.
      /// </summary>
      void Abort_Click(object sender, EventArgs args)
      {
        _cts?.Cancel();
        Close();
      }

      /// <summary>
      /// Async void event handler. Shows progress, downloads the selected version with
      /// cancellation, installs the downloaded file, deletes it, sets the restart flags, updates
      /// the view model and closes after a short pause. Any failure closes the dialog early.
      /// </summary>
      public virtual async void Default_Click(object sender, EventArgs args)
      {
        _progress.Enabled = true;
        _progress_stack.Visible = true;
        _default.Enabled = false;
        _cts = new CancellationTokenSource();

        // Progress<T> captures the UI context it is created on, so each callback posts back to the
        // UI thread. The 0–1 fraction becomes a percentage, e.g. 0.42 → 42.
        var logger = new Progress<float>((value) => { _progress.Value = (int)(value * 100); });
        var yak = _pmvm.TheOneYakClient;
        try
        {
          _status.Text = string.Format(Localization.LocalizeString("Downloading {0} ({1})...", 2162), _name, _version);
          // Downloads to a file and returns its path; StrictVersion from the view model is passed
          // on with the name and version.
          var filename = await yak.Version.Download(_name, _version, _pmvm.StrictVersion, logger, _cts.Token);

          _status.Text = string.Format(Localization.LocalizeString("Installing {0} ({1})...", 2163), _name, _version);
          yak.Install(filename);

          _status.Text = string.Format(Localization.LocalizeString("Successfully installed {0} ({1})", 2164), _name, _version);
          // The downloaded file is deleted only after a successful install.
          File.Delete(filename);
        }
        catch (TaskCanceledException)
        {
          // Cancellation closes without an error message, since the user chose Cancel.
          Close();
          return;
        }
        catch (Exception ex)
        {
          // Yak and API errors are expected failures and show as warnings; anything else shows as
          // an error and is also reported.
          if (ex is ApiException || ex is YakException)
            MessageBox.Show(this, ex.Message, MessageBoxType.Warning);
          else
          {
            MessageBox.Show(this, ex.Message, MessageBoxType.Error);
            HostUtils.ExceptionReport("PackageManager.Install", ex);
          }
          Close();
          return;
        }
        _progress.Value = _progress.MaxValue;

        // An install sets both the plug-in's restart flag and the view model flag that shows the
        // restart banner.
        CommandsPlugIn.PackageManagerApplicationRestartRequired = true;
        _pmvm.GlobalRestartRequired = true;

        // The update is marshalled to the UI thread because it changes collections that are bound
        // to grids.
        Application.Instance.Invoke(() => { _pmvm.UpdateNewlyInstalledPackage(_name, _version); });

        // Give the user a moment to view the successful status.
        await Task.Delay(TimeSpan.FromMilliseconds(500));
        Close();
      }
    }

    /// <summary>
    /// Reuses the install dialog's layout with uninstall texts and a synchronous removal. No
    /// cancellation token is created, so Cancel only closes.
    /// </summary>
    class UninstallDialog : InstallDialog
    {
      public override string DefaultButtonText => Localization.LocalizeString("Uninstall", 2165);
      public override string ActionMessage => Localization.LocalizeString("The following packages will be uninstalled:", 2166);
      public override string PackageText => _name ?? "";

      public UninstallDialog(PackageManagerViewModel pmvm, PackageInformation pi) : base(pmvm, pi) { }

      /// <summary>
      /// Indeterminate progress while removing by package name. A partial removal is still treated
      /// as success but requires a restart, while any other failure shows an error, reports it and
      /// closes.
      /// </summary>
      public override async void Default_Click(object sender, EventArgs args)
      {
        _progress.Indeterminate = true;
        _progress.Enabled = true;
        _progress_stack.Visible = true;
        _default.Enabled = false;
        var yak = _pmvm.TheOneYakClient;

        _status.Text = string.Format(Localization.LocalizeString("Removing {0}", 2167), _name);
        try
        {
          // Runs on the UI thread; the dialog waits for it to finish.
          yak.Remove(_name);
        }
        catch (UninstallException)
        {
          // Indicates we could not remove at least one package file, need to restart Rhino
          CommandsPlugIn.PackageManagerApplicationRestartRequired = true;
          _pmvm.GlobalRestartRequired = true;
        }
        catch (Exception ex)
        {
          MessageBox.Show(this, ex.Message, MessageBoxType.Error);
          HostUtils.ExceptionReport(ex);
          Close();
          return;
        }
        // Reached both on full success and after an UninstallException.
        _status.Text = string.Format(Localization.LocalizeString("Successfully uninstalled {0}", 2168), _name);

        _progress.Indeterminate = false;
        _progress.Value = _progress.MaxValue;

        // Tells the view model which package was removed so both lists can refresh.
        _pmvm.UpdateUninstalledPackage(_name);

        // Give the user a moment to view the successful status.
        await Task.Delay(TimeSpan.FromMilliseconds(500));
        Close();
      }
    }

    /// <summary>
    /// Alternative Online tab with one large card per package. It has its own search box, debounce
    /// timer and pre-release checkbox, mirroring OnlineLayout without its base frame or side panel.
    /// </summary>
    internal class OnlineCardLayout : TableLayout
    {
      /// <summary>
      /// Static icons shared by every card, sized when the class is first used.
      /// </summary>
      public static Image AuthorImage = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_packageManagerAuthorSvg, new Size(10, 10));
      public static Image DateImage = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_packageManagerDateSvg, new Size(12, 12));
      public static Image DownloadsImage = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_packageManagerStarSvg, new Size(12, 12));
      readonly PackageManagerViewModel m_view_model;
      readonly SearchBox m_search_box;
      readonly CheckBox m_pre_release;
      string m_search_terms;
      bool m_ready;

      public bool Ready
      {
        set { m_ready = value; }
      }

      /// <summary>
      /// Single-shot debounce timer: with AutoReset off it fires once, 750 ms after the last
      /// restart.
      /// </summary>
      readonly Timer m_timer = new Timer(750) { AutoReset = false };

      public OnlineCardLayout(PackageManagerViewModel viewModel)
      {
        // Replaces the shared static icons with desaturated versions made from their current
        // images.
        AuthorImage = BitmapHelpers.DesaturateImage(AuthorImage);
        DateImage = BitmapHelpers.DesaturateImage(DateImage);
        DownloadsImage = BitmapHelpers.DesaturateImage(DownloadsImage);
        m_view_model = viewModel;
        m_search_box = new SearchBox
        {
          PlaceholderText = Localization.LocalizeString("Search", 1127),
          AutoSelectMode = AutoSelectMode.Always,
          Text = viewModel.SearchTerm
        };
        m_search_box.TextChanged += Search_TextChanged;
        // Runs on a timer thread. It queues the search and marshals the SearchTerm write to the UI
        // thread.
        m_timer.Elapsed += (s, e) =>
        {
          Task.Run(() => DoSearch(m_search_terms));
          Application.Instance.Invoke(() => m_view_model.SearchTerm = m_search_terms);
        };
        var spinner = new Spinner();
        spinner.BindDataContext(c => c.Enabled, (PackageManagerViewModel m) => m.Spin);
        var grid_view = new GridView
        {
          ShowHeader = false,
          AllowMultipleSelection = false
        };
        grid_view.Columns.Add(new GridColumn
        {
          DataCell = CustomCell.Create<CustomGridCellPackageCardLayout>(),
          Editable = false,
          Resizable = false,
          Expand = true,
          AutoSize = true
        });
        grid_view.BindDataContext(c => c.DataStore, (PackageManagerViewModel m) => m.OnlinePackagesFilterCollection);
        grid_view.SelectedItemBinding.BindDataContext((PackageManagerViewModel m) => m.OnlineSelectedPackage);
        // On macOS the grid is given a fixed height of 72.
        if (HostUtils.RunningOnOSX) grid_view.Height = 72;
        m_pre_release = new CheckBox
        {
          Text = Localization.LocalizeString("Include pre-releases", 1128),
        };
        m_pre_release.BindDataContext(c => c.Checked, (PackageManagerViewModel m) => m.IncludePrereleases, DualBindingMode.TwoWay);
        // As in OnlineLayout, only toggles made after Ready is set start a search.
        m_pre_release.CheckedChanged += (s, e) =>
        {
          if(m_ready)
            Task.Run(() => DoSearch(m_search_terms));
        };
        var auto_update = new CheckBox
        {
          Text = Localization.LocalizeString("Automatically update packages when Rhino starts", 2592),
        };
        auto_update.BindDataContext(c => c.Checked, (PackageManagerViewModel m) => m.AutoUpdate, DualBindingMode.TwoWay);
        var header = new TableLayout
        {
          Padding = 0,
          Spacing = new Size(10,10),
          Rows =
          {
            new TableRow(
              new TableCell { Control = m_search_box, ScaleWidth = true },
              new TableCell { Control = spinner, ScaleWidth = false }
            )
          }
        };
        var main = new TableLayout { Spacing = new Size(8, 8) };
        main.Rows.Add(new TableRow(new TableCell { Control = header }));
        main.Rows.Add(new TableRow(new TableCell { Control = grid_view, ScaleWidth = true }) { ScaleHeight = true });
        main.Rows.Add(new TableRow(new TableCell { Control = m_pre_release }));
        main.Rows.Add(new TableRow(new TableCell { Control = auto_update }));
        Spacing = new Size(10, 10);
        Padding = 10;
        this.Rows.Add(new TableRow(new TableCell { Control = main }));
      }

      /// <summary>
      /// Captures the text and restarts the countdown, so only the last term typed within 750 ms is
      /// searched.
      /// </summary>
      void Search_TextChanged(object sender, EventArgs e)
      {
        m_search_terms = m_search_box.Text;
        m_timer.Stop();
        m_timer.Start();
      }

      /// <summary>
      /// Stops a pending tick before awaiting the view model's online query, so the timer cannot
      /// start a second overlapping search.
      /// </summary>
      async Task DoSearch(string term = null)
      {
        m_timer.Stop();
        await m_view_model.OnlinePackagesTask(term);
      }

      /// <summary>
      /// One card: icon, name, version, author and description on the left, and on the right
      /// downloads, publish date, a version dropdown and an Install button. Every binding resolves
      /// against the row's PackageInformation.
      /// </summary>
      class CustomGridCellPackageCardLayout : TableLayout
      {
        public CustomGridCellPackageCardLayout()
        {
          this.Padding = 0;
          this.Spacing = new Size(6, 2);
          //Hack for OSX to make selections stand out more.
          this.Width = 720;    
          var fontSemiBold = new Font(SystemFont.Bold, 12, FontDecoration.None);
          var font14 = EtoFonts.GetUiFont(Rhino.UI.Fonts.Style.Normal, Rhino.UI.Fonts.Size.Subtitle);
          var imageViewIcon = new ImageView { Width = 48, Height = 48 };
          imageViewIcon.BindDataContext(
          c => c.Image,
          (PackageInformation m) => m.Icon);
          var labelName = new StaticAlignedLabel(TextAlignment.Left)
          {
            Font = fontSemiBold,
            TextColor = Colors.Black,
          };
          labelName.BindDataContext(c => c.Text, (PackageInformation m) => m.Name);
          var dd_versions = new DropDown();
          dd_versions.BindDataContext(c => c.DataStore, (PackageInformation m) => m.VersionsFilterCollection);
          dd_versions.ItemTextBinding = new DelegateBinding<Version, string>(r => r.Number);
          dd_versions.SelectedValueBinding.BindDataContext((PackageInformation m) => m.SelectedVersion);
          // The version dropdown is hidden, not disabled, when the package has no versions.
          dd_versions.BindDataContext(c => c.Visible, (PackageInformation m) => m.HasVersions);
          var authorLabel = new StaticAlignedLabel(TextAlignment.Left)
          {
            TextColor = Colors.DodgerBlue,
            Font = font14
          };
          authorLabel.BindDataContext(
            c => c.Text,
            (PackageInformation m) => m.SelectedVersion != null ? m.SelectedVersion.Authors : string.Empty);
          var labelDescription = new StaticAlignedLabel(TextAlignment.Left)
          {
            VerticalAlignment = VerticalAlignment.Top,
            TextColor = Colors.Black,
            Wrap = WrapMode.Word,
            Font = font14
          };
          labelDescription.BindDataContext(
            c => c.Text,
            (PackageInformation m) => m.TruncatedDescription);
          var downloadsLabel = new StaticAlignedLabel(TextAlignment.Right)
          {
            TextColor = Colors.Gray,
            Font = font14
          };
          downloadsLabel.BindDataContext(
            c => c.Text,
            (PackageInformation m) => $"{m.DownloadCount:N0}");

          var publishedLabel = new StaticAlignedLabel(TextAlignment.Right)
          {
            TextColor = Colors.Gray,
            Font = font14
          };
          publishedLabel.BindDataContext(
            c => c.Text,
            (PackageInformation m) => $"{(m.SelectedVersion != null && m.SelectedVersion.CreatedAt != default ? m.SelectedVersion.CreatedAt.ToShortDateString() : string.Empty)}");
          var labelVersion = new StaticAlignedLabel(TextAlignment.Left);
          labelVersion.BindDataContext(c => c.Text, (PackageInformation m) => m.Version);
          var inner = new TableLayout { Spacing = new Size(8, 8), Padding = 0,};

          inner.Rows.Add(new TableRow(new TableCell{Control = labelName, ScaleWidth = false}, new TableCell{Control = labelVersion, ScaleWidth = false}));
          var authorTable = CreateImageTable(new ImageView { Image = AuthorImage }, authorLabel, true);
          var details = new TableLayout { Spacing = new Size(8, 8) };
          details.Rows.Add(new TableRow(new TableCell { Control = inner, ScaleWidth = true }));
          details.Rows.Add(new TableRow(new TableCell { Control = authorTable, ScaleWidth = false }));
          details.Rows.Add(new TableRow(new TableCell { Control = null, ScaleWidth = false}){ScaleHeight = true});

          var mid = new TableLayout{Spacing = new Size(8, 8)};
          mid.Rows.Add(new TableRow(new TableCell{Control = imageViewIcon, ScaleWidth = false}, new TableCell{Control = details}));

          // The description sits in its own padded block below the icon and details, indented 28
          // on the left and 48 on the right.
          var midB = new TableLayout{ Padding = new Padding(28, 12, 48, 12)};
          midB.Rows.Add(new TableRow(new TableCell{Control = labelDescription, ScaleWidth = false}) { ScaleHeight = true });

          var left = new TableLayout { Spacing = new Size(8, 8) };
          left.Rows.Add(new TableRow(new TableCell { Control = mid, ScaleWidth = false }));
          left.Rows.Add(new TableRow(new TableCell { Control = midB, ScaleWidth = false }) { ScaleHeight = true });

          var downloadsImageView = new ImageView{Image = DownloadsImage};
          var downloadsTable = CreateImageTable(downloadsImageView, downloadsLabel, false);
          var dateImageView = new ImageView { Image = DateImage };
          var publishedTable = CreateImageTable(dateImageView, publishedLabel, false);

          var install_button = new Button {Text = Localization.LocalizeString("Install", 2178), Width = 90};
          install_button.BindDataContext(c => c.Enabled, (PackageInformation m) => m.CanInstall);
          install_button.Click += (s, e) =>
          {
            if (!(s is Button button && button.DataContext is PackageInformation pi))
              return;

            // The view model is read from the DataContext of the window that holds the button; when
            // that context is not a PackageManagerViewModel the click does nothing.
            if (!(button.ParentWindow?.DataContext is PackageManagerViewModel pmvm))
              return;

            // Shown without an owner window, unlike the side panel's dialogs.
            new InstallDialog(pmvm, pi).ShowModal();
          };

          var tl_right = new TableLayout { Spacing = new Size(4, 2), Padding = new Padding(2)};
          tl_right.Rows.Add(new TableRow(new TableCell { Control = downloadsTable, ScaleWidth = false }));
          tl_right.Rows.Add(new TableRow(new TableCell { Control = publishedTable, ScaleWidth = false }));
          // An empty scaling row pushes the version dropdown and Install button to the bottom of
          // the column.
          tl_right.Rows.Add(new TableRow(new TableCell { Control = new Label(), ScaleWidth = false }) { ScaleHeight = true });
          tl_right.Rows.Add(new TableRow(new TableCell { Control = dd_versions, ScaleWidth = false }));
          tl_right.Rows.Add(new TableRow(new TableCell { Control = install_button, ScaleWidth = false}));

          var tl_outer = new TableLayout(){ Spacing = new Size(8, 8), Padding = new Padding(4, 18, 4, 18), Rows =
          {
            new TableRow
            {
              ScaleHeight = true,
              Cells =
              {
                new TableCell
                {
                  Control = left,
                  ScaleWidth = true
                },
                new TableCell
                {
                  Control = tl_right,
                  ScaleWidth = false
                }
              }
            }
          }};
          // Wraps the card with a separator line below it, so cards are visually split in the
          // list.
          var tl_content = new TableLayout { Rows =
          {
            new TableRow
            {
              ScaleHeight = true,
              Cells =
              {
                new TableCell { Control = tl_outer, ScaleWidth = true }
              }
            },
            new TableRow
            {
              Cells =
              {
                new TableCell { Control = new LabelSeparator(), ScaleWidth = true }
              }
            }
          } };
          this.Rows.Add(new TableRow(new TableCell { Control = tl_content, ScaleWidth = false }));
        }

        /// <summary>
        /// Pairs an icon with a label in one row. When left-aligned the row is icon, label, then an
        /// empty null cell; otherwise a null cell comes first, so the icon and label sit against
        /// the right edge.
        /// </summary>
        TableLayout CreateImageTable(ImageView imageView, Label label, bool alignLeft)
        {
          label.TextAlignment = alignLeft ? TextAlignment.Left : TextAlignment.Right;
          var row = alignLeft
            ? new TableRow(imageView, label, null)
            : new TableRow(null, imageView, label);
          return new TableLayout
          {
            Padding = 0,
            Spacing = new Size(2, 1),
            Rows = {row}
          };
        }
      }
    }
  }
}
