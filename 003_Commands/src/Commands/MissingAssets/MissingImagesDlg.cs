/*
 * A resizable dialog that lists a document's assets on tabs for blocks, fonts and images, shows
 * where the selected assets are used, and lets the user remove, replace, gather, bulk-replace or
 * search online for them, or copy or save the list. The constructor builds the controls and
 * layout. When loading completes, the dialog fills the pages, sets button states and only then
 * hooks its events; unloading unhooks them. Each action clears the status, delegates to the
 * selected tab's page, sets a message with a success or failure icon, and calls
 * CompleteDisplayUpdate to rebuild everything. A half-second timer re-checks whether the selected
 * page's items still exist and positions a hover tip. Closing reports the remaining item count to
 * the status bar.
 */
using System;
using System.Collections.Generic;
using Eto.Forms;
using Eto.Drawing;
using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;
using System.IO;
using System.Runtime.InteropServices;
using System.Linq;
using Rhino.Commands;
using Rhino.Resources;
using System.Xml.Linq;
using System.ComponentModel;
using System.Reflection;
using Rhino.Runtime.InteropWrappers;
using Rhino.UI.Internal.TabPanels;
using Icons = Rhino.Resources.Assets.Rhino.Eto.Icons;

namespace Commands.Commands.MissingAssets
{
  /// <summary>
  /// The bool result is true only when Continue closes the dialog; the constructor sets false, and
  /// Abort closes with false.
  /// </summary>
  public class MissingImagesDlg : Dialog<bool>
  {
    #region statics
    /// <summary>
    /// Shared by the button images, the status icon view and the icon loaded in UpdateIconAndText.
    /// </summary>
    static readonly int IconSize = 24;
    static readonly int ButtonHeight = 30;

    /// <summary>
    /// Set by the constructor and by the missing-only checkbox. MissingOnly makes the pages show
    /// only missing items and changes the title.
    /// </summary>
    public enum AssetReportFilter
    {
      MissingOnly = 1,
      AllAssets = 2
    }

    public enum TextureReportResult
    {
      Abort = 1,
      Continue = 2,
      Success = 3,
      Failure = 4
    }

    /// <summary>
    /// Passed to each page's TipText to fetch the single-selection and multi-selection tip text for
    /// a hovered button.
    /// </summary>
    public enum TipControls
    {
      Remove = 1,
      Replace,
      Gather,
      SearchOnline,
      EditContent,
      ReplaceBulk,
      CopyAll,
      SaveAs,
      Continue,
      MissingOnly
    }

    #endregion
    #region member variables

    ListBox m_list_usage;
    ImageView m_icon;
    Button m_button_remove;
    Button m_button_replace;
    Button m_button_search_online;
    Button m_button_replace_bulk;
    Button m_button_gather;
    Button m_button_edit_content;
    CheckBox m_check_dont_show_again;
    Button m_button_save_as;
    Button m_button_copy_all;
    CheckBox m_check_missing_only;
    Button m_button_abort;
    Button m_button_continue;
    Label m_label_selected;
    Label m_label_message;
    /// <summary>
    /// A floating tip that OnTimer shows only while one of the hooked buttons is under the mouse.
    /// </summary>
    CustomTip m_tip;
    AssetReportFilter m_filter;
    /// <summary>
    /// The document is looked up from this serial number on every use, so actions quietly return if
    /// the document no longer exists.
    /// </summary>
    readonly uint m_doc_sn;
    /// <summary>
    /// Rendered by UpdateIconAndText under the action buttons.
    /// </summary>
    string m_Message;
    UITimer m_timer;
    /// <summary>
    /// Both flags can be set at once. UpdateIconAndText checks failure last, so the failure icon
    /// wins.
    /// </summary>
    bool m_Success;
    bool m_Failure;
    /// <summary>
    /// Controls whether the Abort button and the "don't show again" checkbox are visible.
    /// </summary>
    readonly bool m_allow_abort;
    /// <summary>
    /// Size.Empty means no default size. It is applied in the OnLoadComplete override only when no
    /// saved position or settings exist.
    /// </summary>
    private Size m_default_size = Size.Empty;

    /// <summary>
    /// The last button the mouse entered, or null. UpdateTip shows a tip only for the button that
    /// matches it.
    /// </summary>
    object m_MouseControl;

    TabControl m_tabControl;

    public Size DefaultSize
    {
      get => m_default_size;
      set => m_default_size = value;
    }

    #endregion
    #region construction

    /// <summary>
    /// Makes OnClosing save the position only once, even if closing is raised again.
    /// </summary>
    bool closed;
    /// <summary>
    /// Makes Register/UnRegisterControlEvents idempotent. UpdatePages uses it to unhook events
    /// during a rebuild and restore the previous state afterwards.
    /// </summary>
    bool m_eventsRegistered;
    /// <summary>
    /// doc_sn identifies the document, initialFilter picks the first view, and bAllowAbort shows or
    /// hides the Abort path.
    /// </summary>
    public MissingImagesDlg(uint doc_sn, AssetReportFilter initialFilter, bool bAllowAbort)
    {
      m_doc_sn = doc_sn;
      m_filter = initialFilter;
      m_allow_abort = bAllowAbort;

      MinimumSize = new Size(480, 440);
      // macOS gets a wider minimum so the bottom button row fits.
      if (Rhino.Runtime.HostUtils.RunningOnOSX)
        MinimumSize = new Size(570, 440);

      Resizable = true;
      Result = false;
      Width = 680;

      WindowStyle = WindowStyle.Default;

      // Controls must exist before the layout places them. Events are not hooked until loading
      // completes.
      InitializeComponents();
      InitializeLayout();

      // The override below calls base.OnLoadComplete, which raises this event, so the saved
      // position is restored before the data is filled.
      LoadComplete += OnLoadComplete;
      UnLoad += OnUnLoad;

      this.UseRhinoStyle();
    }

    void InitializeComponents()
    {
      // Fires every 0.5 seconds, but only after RegisterControlEvents starts it.
      m_timer = new UITimer { Interval = 0.5 };

      m_check_missing_only = new CheckBox { ThreeState = false, Text = Localization.LocalizeString("Only show missing assets", 2734) };
      m_check_dont_show_again = new CheckBox { ThreeState = false, Text = Localization.LocalizeString("Don't show me this again", 1089) };

      Size svgSize = new Size(IconSize, IconSize);
      m_button_remove = new Button { Height = ButtonHeight, Text = Localization.LocalizeString("Remove", 1090), Image = Icons.TryGet(ResourceIds.Svg_missingImagesDeleteSvg, svgSize) };
      m_button_replace = new Button { Height = ButtonHeight, Text = Localization.LocalizeString("Replace...", 1101), Image = Icons.TryGet(ResourceIds.Svg_missingImagesReplaceSvg, svgSize) };
      m_button_gather = new Button { Height = ButtonHeight, Text = Localization.LocalizeString("Gather...", 976), Image = Icons.TryGet(ResourceIds.Svg_missingImagesGatherSvg, svgSize) };
      m_button_search_online = new Button { Height = ButtonHeight, Text = Localization.LocalizeString("Search Online", 1765), Image = Icons.TryGet(ResourceIds.Svg_missingImagesSearchOnlineSvg, svgSize) };
      m_button_edit_content = new Button { Height = ButtonHeight, Text = " " + Localization.LocalizeString("Edit...", 1624) + " ", Image = Icons.TryGet(ResourceIds.Svg_missingImagesEditSvg, svgSize) };
      m_button_replace_bulk = new Button { Height = ButtonHeight, Text = " " + Localization.LocalizeString("Bulk Replace...", 1488) + " ", Image = Icons.TryGet(ResourceIds.Svg_missingImagesBulkReplaceSvg, svgSize) };
      m_button_copy_all = new Button { Height = ButtonHeight, Text = " " + Localization.LocalizeString("Copy All", 1091) + " ", Image = Icons.TryGet(ResourceIds.Svg_missingImagesCopySvg, svgSize) };
      m_button_save_as = new Button { Height = ButtonHeight, Text = " " + Localization.LocalizeString("Save As...", 1632) + " ", Image = Icons.TryGet(ResourceIds.Svg_missingImagesSaveAsSvg, svgSize) };
      m_button_abort = new Button { Height = ButtonHeight, Text = " " + Localization.LocalizeString("Abort", 1093) + " " };
      m_button_continue = new Button { Width = 128, Height = ButtonHeight, Text = Localization.LocalizeString("Continue", 1094) };
      m_list_usage = new ListBox { Height = 70 };
      m_tip = new CustomTip { Width = 150 };

      m_label_selected = new Label
      {
        Text = Localization.LocalizeString("Selected assets are used in the following places:", 2735),
        TextAlignment = TextAlignment.Left
      };

      m_icon = new ImageView { Width = IconSize, Height = IconSize };
      m_label_message = new Label();

      m_tabControl = new TabControl();

      // The tabs are created here so the layout can place the tab control. UpdatePages later
      // removes any tab that is empty.
      AddPages();
    }

    void InitializeLayout()
    {
      // The status icon and message shown under the action buttons.
      var iconLayout = new TableLayout(new TableRow(new TableCell(m_icon, false), new TableCell(m_label_message, true))) { Spacing = new Size(4, 0) };
      // The trailing null row takes up the spare height, so the buttons stay packed at the top of
      // the column.
      var actionsLayout = new TableLayout(
        new TableRow(m_button_remove),
        new TableRow(m_button_replace),
        new TableRow(m_button_gather),
        new TableRow(m_button_search_online),
        iconLayout,
        null)
      {
        Width = 135,
        Spacing = new Size(0, 6),
        Padding = new Padding(4, 0)
      };

      var usageLayout = new TableLayout(new TableRow(m_button_edit_content), null) { Width = 135, Spacing = new Size(0, 6), Padding = new Padding(4, 0) };

      // The tab control takes the spare width and the action column keeps its 135 px.
      var assetLayout = new TableRow(new TableCell(m_tabControl, true), new TableCell(actionsLayout, false)) { ScaleHeight = true };
      var usageTableRow = new TableRow(new TableCell(m_list_usage, true), new TableCell(usageLayout, false)) { ScaleHeight = true };
      // The checkbox cell scales and pushes the bottom buttons to the right edge.
      var buttonRow = new TableRow(new TableCell(m_check_dont_show_again, true), m_button_replace_bulk, m_button_copy_all, m_button_save_as, m_button_abort, m_button_continue) { ScaleHeight = false };
      var bottomLayout = new TableLayout(buttonRow) { Spacing = new Size(5, 0) };

      var selectedLabel = new TableRow(new TableCell(m_label_selected)) { ScaleHeight = false };
      var assetTableLayout = new TableLayout { Rows = { assetLayout } };

      var usageOuterTableLayout = new TableLayout { Spacing = new Size(0, 3), Rows = { selectedLabel, usageTableRow } };

      // Only the asset tabs row scales vertically. The checkbox row, the usage area and the button
      // row keep their natural height.
      var layout = new TableLayout
      {
        Padding = new Padding(5),
        Spacing = new Size(5, 5),
        Rows = {
          new TableRow(new TableCell(m_check_missing_only, true)){ScaleHeight = false},
          new TableRow(assetTableLayout){ScaleHeight = true },
          new TableRow(usageOuterTableLayout){ScaleHeight = false },
          new TableRow(bottomLayout){ScaleHeight = false }
          }
      };

      Content = layout;
    }

    /// <summary>
    /// Events are hooked last so the initial fill and the checkbox assignment do not run the
    /// selection and toggle handlers.
    /// </summary>
    void OnLoadComplete(object sender, EventArgs e)
    {
      DisplayData();
      EnableDisableControls();
      RegisterControlEvents();
    }

    /// <summary>
    /// Unhooking stops the timer and removes the application-wide escape-key subscription, which
    /// would otherwise keep referencing this dialog.
    /// </summary>
    void OnUnLoad(object sender, EventArgs e)
    {
      UnRegisterControlEvents();
      DestroyUsageList();
    }

    /// <summary>
    /// Falls back when no saved position exists. It applies m_default_size only if the window has
    /// no size yet and no settings entry for this window type.
    /// </summary>
    protected override void OnLoadComplete(EventArgs e)
    {
      // Restore the dialog's position from the last time it was used.
      var restored = this.RestorePosition(GetType());
      if (!restored)
      {
        if (Size.Width <= 0 || Size.Height <= 0)
        {
          if (m_default_size.Equals(Size.Empty))
          {
            // This branch only applies when no default size was set.
            if (MinimumSize.IsZero)
              MinimumSize = new Size(350, 450);
          }
          else if (this.SettingsChildFromWindowType(GetType()) == null)
            Size = m_default_size;
        }
      }

      base.OnLoadComplete(e);
      // Runs after the restore so a position saved on a screen that is now gone is pulled back
      // onto a visible one.
      this.ForceOnScreen();
    }

    protected override void OnClosing(CancelEventArgs e)
    {
      if (!closed)
      {
        // Save dialog's position for the next time it is used.
        this.SavePosition(GetType());
      }
      closed = true;
      base.OnClosing(e);
    }

    void RegisterControlEvents()
    {
      if (m_eventsRegistered) return;
      m_eventsRegistered = true;

      // The timer runs only while events are registered.
      m_timer.Elapsed += OnTimer;
      m_timer.Start();

      m_check_dont_show_again.CheckedChanged += OnDontChecked;

      m_list_usage.SelectedIndexChanged += OnSelChangedUsageList;
      m_list_usage.MouseDoubleClick += OnDblClkUsageList;
      m_button_remove.Click += OnRemoveButtonClicked;
      m_button_replace.Click += OnReplaceButtonClicked;
      m_button_replace_bulk.Click += OnReplaceBulkButtonClicked;
      m_button_gather.Click += OnGatherButtonClicked;
      m_button_search_online.Click += OnSearchOnlineButtonClicked;
      m_button_edit_content.Click += OnEditContentButtonClicked;
      m_button_save_as.Click += OnSaveAsButtonClicked;
      m_button_copy_all.Click += OnCopyAllButtonClicked;
      m_check_missing_only.CheckedChanged += OnMissingOnlyChecked;
      m_button_abort.Click += OnAbortButtonClicked;
      m_button_continue.Click += OnContinueButtonClicked;

      m_button_remove.MouseEnter += OnMouseEnter;
      m_button_replace.MouseEnter += OnMouseEnter;
      m_button_replace_bulk.MouseEnter += OnMouseEnter;
      m_button_gather.MouseEnter += OnMouseEnter;
      m_button_search_online.MouseEnter += OnMouseEnter;
      m_button_edit_content.MouseEnter += OnMouseEnter;
      m_button_save_as.MouseEnter += OnMouseEnter;
      m_button_copy_all.MouseEnter += OnMouseEnter;
      m_button_continue.MouseEnter += OnMouseEnter;

      m_button_remove.MouseLeave += OnMouseLeave;
      m_button_replace.MouseLeave += OnMouseLeave;
      m_button_replace_bulk.MouseLeave += OnMouseLeave;
      m_button_gather.MouseLeave += OnMouseLeave;
      m_button_search_online.MouseLeave += OnMouseLeave;
      m_button_edit_content.MouseLeave += OnMouseLeave;
      m_button_save_as.MouseLeave += OnMouseLeave;
      m_button_copy_all.MouseLeave += OnMouseLeave;
      m_button_continue.MouseLeave += OnMouseLeave;

      m_tabControl.SelectedIndexChanged += OnTabPageIndexChanged;
      RhinoApp.EscapeKeyPressed += OnEscapeKeyPressed;


      // Only MissingAssetsPage tabs have a tree grid. The empty-result placeholder tab is skipped.
      foreach (var page in m_tabControl.Pages)
      {
        MissingAssetsPage p = page as MissingAssetsPage;
        if (null == p) continue;

        p.TreeGridViewControl.SelectedItemsChanged += this.OnSelChangedFileList;
        p.TreeGridViewControl.SizeChanged += this.OnSizeChangedFileList;
        p.TreeGridViewControl.MouseDoubleClick += this.OnDblClkImageList;
      }
    }

    /// <summary>
    /// Mirrors RegisterControlEvents and stops the timer first so no tick runs while handlers are
    /// detached.
    /// </summary>
    void UnRegisterControlEvents()
    {
      if (!m_eventsRegistered) return;
      m_eventsRegistered = false;

      m_timer.Stop();
      m_timer.Elapsed -= OnTimer;

      m_check_dont_show_again.CheckedChanged -= OnDontChecked;

      m_list_usage.SelectedIndexChanged -= OnSelChangedUsageList;
      m_list_usage.MouseDoubleClick -= OnDblClkUsageList;
      m_button_replace.Click -= OnReplaceButtonClicked;
      m_button_replace_bulk.Click -= OnReplaceBulkButtonClicked;
      m_button_gather.Click -= OnGatherButtonClicked;
      m_button_search_online.Click -= OnSearchOnlineButtonClicked;
      m_button_edit_content.Click -= OnEditContentButtonClicked;
      m_button_save_as.Click -= OnSaveAsButtonClicked;
      m_button_copy_all.Click -= OnCopyAllButtonClicked;
      m_check_missing_only.CheckedChanged -= OnMissingOnlyChecked;
      m_button_abort.Click -= OnAbortButtonClicked;
      m_button_continue.Click -= OnContinueButtonClicked;

      m_button_remove.Click -= OnRemoveButtonClicked;
      m_button_remove.MouseEnter -= OnMouseEnter;
      m_button_replace.MouseEnter -= OnMouseEnter;
      m_button_replace_bulk.MouseEnter -= OnMouseEnter;
      m_button_gather.MouseEnter -= OnMouseEnter;
      m_button_search_online.MouseEnter -= OnMouseEnter;
      m_button_edit_content.MouseEnter -= OnMouseEnter;
      m_button_save_as.MouseEnter -= OnMouseEnter;
      m_button_copy_all.MouseEnter -= OnMouseEnter;
      m_button_continue.MouseEnter -= OnMouseEnter;

      m_button_remove.MouseLeave -= OnMouseLeave;
      m_button_replace.MouseLeave -= OnMouseLeave;
      m_button_replace_bulk.MouseLeave -= OnMouseLeave;
      m_button_gather.MouseLeave -= OnMouseLeave;
      m_button_search_online.MouseLeave -= OnMouseLeave;
      m_button_edit_content.MouseLeave -= OnMouseLeave;
      m_button_save_as.MouseLeave -= OnMouseLeave;
      m_button_copy_all.MouseLeave -= OnMouseLeave;
      m_button_continue.MouseLeave -= OnMouseLeave;

      m_tabControl.SelectedIndexChanged -= OnTabPageIndexChanged;
      RhinoApp.EscapeKeyPressed -= OnEscapeKeyPressed;

      foreach (var page in m_tabControl.Pages)
      {
        MissingAssetsPage p = page as MissingAssetsPage;
        if (null == p) continue;

        p.TreeGridViewControl.SelectedItemsChanged -= this.OnSelChangedFileList;
        p.TreeGridViewControl.SizeChanged -= this.OnSizeChangedFileList;
        p.TreeGridViewControl.MouseDoubleClick -= this.OnDblClkImageList;
      }
    }

    /// <summary>
    /// Syncs the checkbox and the title with m_filter and refills every page. It clears the usage
    /// list first, since that list belongs to the old selection.
    /// </summary>
    void DisplayData()
    {
      DestroyUsageList();
      var showOnlyMissing = m_filter == AssetReportFilter.MissingOnly;
      m_check_missing_only.Checked = showOnlyMissing;
      Title = showOnlyMissing ? Localization.LocalizeString("Missing Assets", 3200) : Localization.LocalizeString("All Assets", 3201);
      UpdatePages();
    }

    /// <summary>
    /// Button states are derived from the selected tab. For example, with 3 items, 2 selected and 1
    /// of those existing, Replace, Remove, Search Online and Gather are enabled. If neither
    /// selected item exists, Gather is disabled.
    /// </summary>
    void EnableDisableControls()
    {
      bool selected = false, hasitems = false, hasExistingItems = false;

      MissingAssetsPage.PageType pgType = MissingAssetsPage.PageType.Unknown;

      var p = m_tabControl.SelectedPage as MissingAssetsPage;

      if (null != p)
      {
        pgType = p.Type;

        // A page with a null data store counts as having no items.
        hasitems = (p.TreeGridViewControl.DataStore?.Count ?? 0) > 0;
        selected = hasitems && (p.TreeGridViewControl.SelectedItems.Count() > 0);

        if (selected)
        {
          var gvSelectedCount = p.TreeGridViewControl?.SelectedItems?.OfType<MissingAssetsPage.AssetListTreeGridItem>().Where(x => x.Exists).Count();
          hasExistingItems = gvSelectedCount != null && gvSelectedCount > 0;
        }

      }

      m_button_replace.Enabled = selected;
      m_button_remove.Enabled = selected;
      m_button_gather.Enabled = hasExistingItems;
      m_button_search_online.Enabled = selected;
      // Depends only on the usage list selection, not on the tab.
      bool bEnableEditContentButton = m_list_usage.SelectedIndex >= 0;
      m_button_edit_content.Enabled = bEnableEditContentButton;
      m_button_copy_all.Enabled = hasitems;
      m_button_save_as.Enabled = hasitems;
      m_button_replace_bulk.Enabled = hasitems;

      // Show/hide buttons that don't apply to the selected page tab.
      m_button_replace.Visible = pgType != MissingAssetsPage.PageType.Unknown;
      // Unknown covers the placeholder tab, which hides every page-specific button. Remove, Gather
      // and Edit appear only for the image and block page types, and Search Online only for
      // images.
      m_button_remove.Visible = pgType == MissingAssetsPage.PageType.Images || pgType == MissingAssetsPage.PageType.Blocks;
      m_button_gather.Visible = pgType == MissingAssetsPage.PageType.Images || pgType == MissingAssetsPage.PageType.Blocks;
      m_button_search_online.Visible = pgType == MissingAssetsPage.PageType.Images;
      m_button_edit_content.Visible = pgType == MissingAssetsPage.PageType.Images || pgType == MissingAssetsPage.PageType.Blocks;
      m_button_copy_all.Visible = pgType != MissingAssetsPage.PageType.Unknown;
      m_button_save_as.Visible = pgType != MissingAssetsPage.PageType.Unknown;
      m_button_replace_bulk.Visible = pgType != MissingAssetsPage.PageType.Unknown;

      m_button_abort.Visible = m_allow_abort;
      m_check_dont_show_again.Visible = m_allow_abort;
    }

    /// <summary>
    /// Recreates the three tabs from scratch. This brings back tabs that UpdatePages removed for
    /// being empty. The selected index carries over, and -1 becomes 0.
    /// </summary>
    void AddPages()
    {
      var selPageIndex = m_tabControl.SelectedIndex;
      m_tabControl.Pages.Clear();

      m_tabControl.Pages.Add(new BlocksPage { Text = Localization.LocalizeString("Blocks", 3202) });
      m_tabControl.Pages.Add(new FontsPage { Text = Localization.LocalizeString("Fonts", 3203) });
      m_tabControl.Pages.Add(new ImagesPage { Text = Localization.LocalizeString("Images", 3293) });

      m_tabControl.SelectedIndex = selPageIndex < 0 ? 0 : selPageIndex;
    }

    /// <summary>
    /// Fills each asset page and labels its tab with the count, for example "Images (4)". It drops
    /// empty tabs, adds a placeholder if nothing is left, and otherwise reselects the previously
    /// selected page by Id.
    /// </summary>
    void UpdatePages()
    {
      // Guid.Empty when the placeholder was selected, so no page matches it later.
      var lastPageId = m_tabControl.SelectedPage is MissingAssetsPage ? ((MissingAssetsPage)m_tabControl.SelectedPage).Id : Guid.Empty;
      var doc = RhinoDoc.FromRuntimeSerialNumber(m_doc_sn);
      if (null == doc) return;

      bool restoreEvents = m_eventsRegistered;
      // Unhooking keeps tab removal and reselection from running OnTabPageIndexChanged and the
      // grid handlers mid-rebuild.
      if (restoreEvents) UnRegisterControlEvents();

      // Empty tabs are collected and removed after the loop, because removing pages while
      // enumerating them would break the enumeration.
      var emptyTabs = new List<TabPage>();

      foreach (var t in m_tabControl.Pages)
      {
        var page = t as MissingAssetsPage;
        if (null != page)
        {
          page.DisplayData(doc, m_check_missing_only.Checked.GetValueOrDefault());
          var assetCount = page.TreeGridViewControl.DataStore?.Count ?? 0;
          t.Text = page.Title + " (" + assetCount.ToString() + ")";

          if (assetCount == 0) emptyTabs.Add(t);
        }
      }

      foreach (var p in emptyTabs)
        m_tabControl.Pages.Remove(p);

      // Special case for pages with no data at all
      if (m_tabControl.Pages.Count <= 0)
      {
        var emptyLabel = new Label
        {
          Text = m_check_missing_only.Checked.GetValueOrDefault() ? Localization.LocalizeString("No missing assets found", 3294) : Localization.LocalizeString("No assets found", 3295),
          TextAlignment = TextAlignment.Center,
          VerticalAlignment = VerticalAlignment.Top
        };
        // A plain TabPage, not a MissingAssetsPage, so EnableDisableControls sees
        // PageType.Unknown.
        m_tabControl.Pages.Add(new TabPage { Text = "", Content = emptyLabel });
      }
      else
      {
        // Restore the last page for any page that had data
        foreach (var t in m_tabControl.Pages)
        {
          var page = t as MissingAssetsPage;
          if (null != page)
          {
            if (page.Id == lastPageId)
            {
              m_tabControl.SelectedPage = t;
              break;
            }
          }
        }

        // If we're out of range, go back to the Blocks tab (first one)
        if (m_tabControl.SelectedIndex >= m_tabControl.Pages.Count())
          m_tabControl.SelectedIndex = 0;

      }
      // Events are rehooked only if they were hooked on entry, so a call before loading completes
      // leaves them unhooked.
      if (restoreEvents) RegisterControlEvents();
    }

    void DestroyUsageList()
    {
      m_list_usage.Items.Clear();
    }

    /// <summary>
    /// Returns true only when the mouse is over this button. The plural text is used when more than
    /// one item is selected and a plural is given. A localized period is appended if the text lacks
    /// one.
    /// </summary>
    bool UpdateTip(bool below, Button button, string normalOne, string normalMany = "")
    {
      var mouseButton = m_MouseControl as Button;
      if (null != mouseButton)
      {
        if (mouseButton != button)
          return false;
      }
      else
      {
        return false;
      }

      string s = normalOne;
      var selCount = 0;

      var page = m_tabControl?.SelectedPage as MissingAssetsPage;

      if (page != null)
        selCount = page.TreeGridViewControl.SelectedItems.Count();

      if (selCount > 1 && normalMany != "")
        s = normalMany;

      var slen = s.Length;
      if (slen > 0 && s[slen - 1] != '.')
        s = s + Localization.LocalizeString(".", 1085);


      // Location is relative to the parent, so it is converted to screen coordinates for the tip.
      var buttonLoc = new Point(button.Parent.PointToScreen(button.Location));
      int border = 8;
      int gap = 8;
      int xAdj = 0;
      // On Windows the tip sits closer to the button. A tip below a button is also shifted 6 px
      // left.
      if (Rhino.Runtime.HostUtils.RunningOnWindows)
      {
        border = 3;
        gap = 5;
        xAdj = 6;
      }

      // For example, a button at screen (100,200) with height 30, shown below, puts the tip at
      // (94,235) on Windows and at (100,238) elsewhere. Shown to the right, it sits at x = 100 +
      // width + 3 (or + 8).
      if (below)
        m_tip.Location = new Point(buttonLoc.X - xAdj, buttonLoc.Y + button.Height + gap);
      else
        m_tip.Location = new Point(buttonLoc.X + button.Width + border, buttonLoc.Y);

      m_tip.Text = s;
      return true;
    }

    /// <summary>
    /// Used only for the Continue tip when the missing-only filter is on. It sums over every asset
    /// tab's top-level data store, not just the selected tab.
    /// </summary>
    int MissingAssetsCount
    {
      get
      {
        var missingItemCount = 0;

        foreach (var p in m_tabControl?.Pages)
        {
          var page = p as MissingAssetsPage;

          if (page == null)
            continue;

          // Count the missing assets in the current page.
          if (page.TreeGridViewControl?.DataStore is TreeGridItemCollection gridViewTreeItems)
          {
            IEnumerable<bool> missingAssets = from item in gridViewTreeItems
                                              select
                                              item as MissingAssetsPage.AssetListTreeGridItem != null &&
                                              !(item as MissingAssetsPage.AssetListTreeGridItem).Exists;

            // Add it to the running total
            missingItemCount += missingAssets.Count();
          }
        }

        return missingItemCount;
      }
    }

    /// <summary>
    /// Each tick compares every item's stored Exists flag with the document. The first change
    /// updates that flag, ends the scan and triggers one full refresh.
    /// </summary>
    void OnTimer(object sender, EventArgs e)
    {
      if (null == m_tabControl) return;
      var page = m_tabControl.SelectedPage as MissingAssetsPage;
      if (null == page) return;
      if (!(page.TreeGridViewControl.DataStore is TreeGridItemCollection gv)) return;

      RhinoDoc.FromRuntimeSerialNumber(m_doc_sn);
      var bRefreshNeeded = false;
      foreach (var it in gv)
      {
        var mi = it as MissingAssetsPage.AssetListTreeGridItem;
        if (mi != null)
        {
          var b = page.ExistsInDocument(mi);
          if (mi.Exists != b)
          {
            mi.Exists = b;
            bRefreshNeeded = true; // Don't refresh now or we can crash if a new tab is being added/removed
            break;
          }
        }
      }
      if (bRefreshNeeded)
        CompleteDisplayUpdate();

      var bButtonHovered = false;
      // The || short-circuits, so once one button claims the tip, the remaining UpdateTip calls
      // are skipped and the tip stays where it was placed.
      page.TipText(TipControls.Remove, out string normalOne, out string normalMany);
      bButtonHovered = bButtonHovered || UpdateTip(false, m_button_remove, normalOne, normalMany);

      page.TipText(TipControls.Replace, out normalOne, out normalMany);
      bButtonHovered = bButtonHovered || UpdateTip(false, m_button_replace, normalOne, normalMany);

      page.TipText(TipControls.Gather, out normalOne, out normalMany);
      bButtonHovered = bButtonHovered || UpdateTip(false, m_button_gather, normalOne, normalMany);

      page.TipText(TipControls.SearchOnline, out normalOne, out normalMany);
      bButtonHovered = bButtonHovered || UpdateTip(false, m_button_search_online, normalOne, normalMany);

      page.TipText(TipControls.EditContent, out normalOne, out normalMany);
      bButtonHovered = bButtonHovered || UpdateTip(false, m_button_edit_content, normalOne, normalMany);

      page.TipText(TipControls.ReplaceBulk, out normalOne, out normalMany);
      bButtonHovered = bButtonHovered || UpdateTip(true, m_button_replace_bulk, normalOne, normalMany);

      page.TipText(TipControls.CopyAll, out normalOne, out normalMany);
      bButtonHovered = bButtonHovered || UpdateTip(true, m_button_copy_all, normalOne, normalMany);

      page.TipText(TipControls.SaveAs, out normalOne, out normalMany);
      bButtonHovered = bButtonHovered || UpdateTip(true, m_button_save_as, normalOne, normalMany);

      // With the missing-only filter on, the Continue tip mentions the count: one gets the
      // singular text, and more than one gets it formatted in. Zero keeps the plain text.
      var s = Localization.LocalizeString("Close this window", 1702);
      if (m_check_missing_only.Checked.GetValueOrDefault())
      {
        var missingAssetCt = MissingAssetsCount;
        if (1 == missingAssetCt)
          s = Localization.LocalizeString("Close this window and continue without the missing assets", 3296);
        else if (missingAssetCt > 1)
          s = string.Format(Localization.LocalizeString("Close this window and continue without the {0} missing assets", 3297), missingAssetCt);
      }
      bButtonHovered = bButtonHovered || UpdateTip(true, m_button_continue, s, "");

      // Abort has no MouseEnter handler, so it never shows a tip.
      m_tip.Visible = bButtonHovered;
    }

    void OnDontChecked(object sender, EventArgs e)
    {
      // Applied on each toggle rather than on close. Checking the box turns the
      // check-support-files-before-rendering option off.
      Rhino.Render.SupportOptions.SetCheckSupportFilesBeforeRendering(!m_check_dont_show_again.Checked.GetValueOrDefault());
    }

    /// <summary>
    /// Usage list keys are object Guid strings, which Guid.Parse requires. The matching object is
    /// selected in the document, and the views redraw only if selection succeeded.
    /// </summary>
    void OnSelChangedUsageList(object sender, EventArgs e)
    {
      // highlight this object in the active doc
      var selIndex = m_list_usage.SelectedIndex;
      if (selIndex < 0 || selIndex >= m_list_usage.Items.Count)
        return;

      var doc = RhinoDoc.FromRuntimeSerialNumber(m_doc_sn);
      if (null == doc)
      {
        return;
      }
      var id = Guid.Parse(m_list_usage.Items[selIndex].Key);
      if (Guid.Empty == id)
        return;

      if (doc.Objects.Select(id))
        doc.Views.Redraw();

      EnableDisableControls();
    }

    /// <summary>
    /// Passes the selected usage entry as a (text, key) pair to the page. The display refreshes
    /// only if the page reports that it edited something.
    /// </summary>
    void EditContent()
    {
      ClearMessages();

      var selIndex = m_list_usage.SelectedIndex;
      if (selIndex < 0 || selIndex >= m_list_usage.Items.Count)
        return;

      var doc = RhinoDoc.FromRuntimeSerialNumber(m_doc_sn);
      if (null == doc) return;

      var page = m_tabControl?.SelectedPage as MissingAssetsPage;
      if (page != null)
      {
        var usage = new System.Tuple<string, string>(m_list_usage.Items[selIndex].Text, m_list_usage.Items[selIndex].Key);

        if (page.Edit(usage))
        {
          CompleteDisplayUpdate();
          doc.Views.Redraw();
        }
      }
    }

    /// <summary>
    /// The order matters: pages are rebuilt first, which also clears the usage list, then the usage
    /// list is refilled, and only then are button states computed from the new contents.
    /// </summary>
    void CompleteDisplayUpdate()
    {
      DisplayData();
      DisplayUsageData();
      EnableDisableControls();
    }

    /// <summary>
    /// Unhooks events while the list is cleared and refilled so list selection changes do not run
    /// their handlers. It ends with events registered whatever their state before.
    /// </summary>
    void DisplayUsageData()
    {
      UnRegisterControlEvents();
      DestroyUsageList();
      var doc = RhinoDoc.FromRuntimeSerialNumber(m_doc_sn);
      if (null != doc)
      {
        var page = m_tabControl?.SelectedPage as MissingAssetsPage;

        if (page != null)
        {
          var usage = page.Usage;

          if (usage != null && usage.Count() > 0)
          {
            foreach (var tuple in usage)
              m_list_usage.Items.Add(tuple.Item1, tuple.Item2);
          }
        }
      }

      RegisterControlEvents();
    }

    /// <summary>
    /// Builds text from the selected tab's top-level tree item names, one per line with CRLF
    /// endings. Empty names are skipped, and the result is empty when no asset tab is selected.
    /// </summary>
    string ListBoxToString()
    {
      string rc = "";

      var page = m_tabControl?.SelectedPage as MissingAssetsPage;

      if (page != null)
      {
        if (page.TreeGridViewControl?.DataStore is TreeGridItemCollection gv)
        {
          foreach (var it in gv)
          {
            var name = (it as MissingAssetsPage.AssetListTreeGridItem).Name;
            if (!string.IsNullOrEmpty(name))
            {
              rc += name;
              rc += "\r\n";
            }
          }
        }

      }
      return rc;
    }

    /// <summary>
    /// Delegates to the page, then shows the success message, rebuilds the display and redraws.
    /// </summary>
    void Replace()
    {
      ClearMessages();
      var doc = RhinoDoc.FromRuntimeSerialNumber(m_doc_sn);
      if (null == doc) return;

      var page = m_tabControl?.SelectedPage as MissingAssetsPage;

      if (page != null)
      {
        page.Replace();

        SetMessage(Localization.LocalizeString("Replace successful", 1738));
        SetSuccess();
        CompleteDisplayUpdate();
        doc.Views.Redraw();
      }
    }

    /// <summary>
    /// The selected row and selection are captured first, because CompleteDisplayUpdate rebuilds
    /// the data store.
    /// </summary>
    void Remove()
    {
      ClearMessages();
      var doc = RhinoDoc.FromRuntimeSerialNumber(m_doc_sn);
      if (null == doc) return;

      var page = m_tabControl?.SelectedPage as MissingAssetsPage;

      if (page != null)
      {
        var selrow = page.TreeGridViewControl.SelectedRow;
        var selected = page.TreeGridViewControl.SelectedItems;

        if (page.Remove())
        {
          SetMessage(Localization.LocalizeString("Remove successful", 1739));
          SetSuccess();
          CompleteDisplayUpdate();

          // Deselect what was selected before and try to set the select to the index that was before the selected items were removed.
          if (selected.Count() > 1)
            page.TreeGridViewControl.UnselectAll();

          // pick the item that was below the removed index
          try
          {
            if (selrow < page.TreeGridViewControl.DataStore.Count && selrow >= 0)
            {
              page.TreeGridViewControl.SelectedRow = selrow;
            }
          }
          catch (Exception)
          {
            // cannot select that row for some reason 
          }
        }
      }
    }

    /// <summary>
    /// Returns without a message when the page's Gather returns false. Otherwise it refreshes and
    /// reports failure for zero copied files and success with the count for one or more.
    /// </summary>
    void Gather()
    {
      ClearMessages();
      var doc = RhinoDoc.FromRuntimeSerialNumber(m_doc_sn);
      if (null == doc) return;

      var page = m_tabControl?.SelectedPage as MissingAssetsPage;

      if (page == null)
        return;

      int gatheredCount = 0;
      if (!page.Gather(out gatheredCount))
        return;

      CompleteDisplayUpdate();
      doc.Views.Redraw();
      if (gatheredCount == 0)
      {
        SetMessage(Localization.LocalizeString("No files could be copied", 1740));
        SetFailure();
      }
      else
      {
        string s = Localization.LocalizeString("1 file copied; assets updated", 3298);
        if (gatheredCount > 1)
          s = string.Format(Localization.LocalizeString("{0} files copied; assets updated", 3299), gatheredCount);
        SetMessage(s);
        SetSuccess();
      }
    }

    /// <summary>
    /// Calls the native online search once per selected item and counts failures. For example, with
    /// 3 selected and 1 failure, it reports "Download failed for 1 of 3 files" and still refreshes,
    /// because at least one succeeded.
    /// </summary>
    void SearchOnline()
    {
      ClearMessages();
      var doc = RhinoDoc.FromRuntimeSerialNumber(m_doc_sn);
      if (null == doc) return;

      var page = m_tabControl?.SelectedPage as MissingAssetsPage;

      if (page != null)
      {
        var selected = page.TreeGridViewControl.SelectedItems;
        if (selected.Count() <= 0)
          return;

        int navigatesFailed = 0;
        foreach (var filename in selected.Cast<MissingAssetsPage.AssetListTreeGridItem>())
        {
          if (!UnsafeNativeMethods.Rdk_SearchOnline(m_doc_sn, filename.Name))
            navigatesFailed++;
        }

        string s = Localization.LocalizeString("Download successful", 1749);
        if (navigatesFailed == 0)
          SetSuccess();
        else
        {
          SetFailure();

          s = Localization.LocalizeString("Download failed", 1766);
          if (selected.Count() > 1)
            s = string.Format(Localization.LocalizeString("Download failed for {0} of {1} files", 1767), navigatesFailed, selected.Count());
        }
        SetMessage(s);
        if (navigatesFailed < selected.Count())
        {
          CompleteDisplayUpdate();
          doc.Views.Redraw();
        }
      }
    }

    /// <summary>
    /// The page returns the found and replaced counts. A native call formats them into the message,
    /// and failure is set only when both are zero.
    /// </summary>
    void ReplaceBulk()
    {
      ClearMessages();
      RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(m_doc_sn);
      if (null == doc)
        return;

      var page = m_tabControl?.SelectedPage as MissingAssetsPage;

      if (page == null)
        return;

      if (!page.ReplaceBulk(out int filesFound, out int filesReplaced, out bool typeMismatch))
        return;

      // The using block releases the native string buffer once its text is copied.
      using (var sh = new StringHolder())
      {
        UnsafeNativeMethods.Rdk_GetBulkReplaceResultString(filesFound, filesReplaced, sh.NonConstPointer());
        SetMessage(sh.ToString());
      }

      if (filesFound == 0 && filesReplaced == 0)
        SetFailure();
      else
        SetSuccess();

      if (typeMismatch)
        MessageBox.Show(Localization.LocalizeString("At least one file was replaced by a similar file of a different type", 1698), MessageBoxType.Information);

      CompleteDisplayUpdate();
      doc.Views.Redraw();
    }

    /// <summary>
    /// The escape key is forwarded to every asset tab, not just the selected one.
    /// </summary>
    void OnEscapeKeyPressed(object sender, EventArgs e)
    {
      foreach (var page in m_tabControl.Pages)
      {
        var p = page as MissingAssetsPage;
        if (null == p) continue;
        p.OnEscapeKeyPressed();
      }
    }

    /// <summary>
    /// Cancelling the file dialog only clears the status. Any exception while writing shows the
    /// failure message.
    /// </summary>
    void OnSaveAsButtonClicked(object sender, EventArgs e)
    {
      ClearMessages();
      var dlg = new SaveFileDialog();
      dlg.Filters.Add(new FileFilter(Localization.LocalizeString("Text files (*.txt)", 1102), new[] { ".txt" }));
      dlg.Title = Localization.LocalizeString("Save Text File", 1103);
      if (DialogResult.Ok == dlg.ShowDialog(RhinoEtoApp.MainWindow))
      {
        try
        {
          File.WriteAllText(dlg.FileName, ListBoxToString());
          SetMessage(Localization.LocalizeString("Save successful", 1776));
          SetSuccess();
        }
        catch
        {
          SetMessage(Localization.LocalizeString("Failed to save file", 1777));
          SetFailure();
        }
      }
    }

    /// <summary>
    /// Puts the same newline-separated name list used by Save As on the clipboard.
    /// </summary>
    void OnCopyAllButtonClicked(object sender, EventArgs e)
    {
      Clipboard cb = new Clipboard();
      cb.Text = ListBoxToString();
      SetMessage(Localization.LocalizeString("Copy successful", 1778));
      SetSuccess();
    }

    /// <summary>
    /// A new asset selection makes the old status stale, refreshes the usage list and updates the
    /// button states.
    /// </summary>
    void OnSelChangedFileList(object sender, EventArgs e)
    {
      ClearMessages();
      DisplayUsageData();
      EnableDisableControls();
    }

    /// <summary>
    /// Resizes the first column on every asset tab to the grid width minus 20 px for the vertical
    /// scrollbar. For example, a 400 px grid gets a 380 px column.
    /// </summary>
    void OnSizeChangedFileList(object sender, EventArgs e)
    {
      var vScrollbarWidth = 20;
      foreach (var page in m_tabControl.Pages)
      {
        var p = page as MissingAssetsPage;
        if (null != p?.TreeGridViewControl)
        {
          p.TreeGridViewControl.ReloadData();
          p.TreeGridViewControl.Columns[0].Width = (int)p.TreeGridViewControl.Width - vScrollbarWidth;
        }
      }
    }

    void OnMouseEnter(object sender, EventArgs e)
    {
      m_MouseControl = sender;
    }

    /// <summary>
    /// Only clears the tracked control if it is still this sender, so entering a new button before
    /// leaving the old one keeps the new button tracked.
    /// </summary>
    void OnMouseLeave(object sender, EventArgs e)
    {
      if (m_MouseControl == sender)
        m_MouseControl = null;
    }

    void OnReplaceButtonClicked(object sender, EventArgs e)
    {
      Replace();
    }

    void OnRemoveButtonClicked(object sender, EventArgs e)
    {
      Remove();
    }

    void OnGatherButtonClicked(object sender, EventArgs e)
    {
      Gather();
    }

    void OnSearchOnlineButtonClicked(object sender, EventArgs e)
    {
      SearchOnline();
    }

    void OnReplaceBulkButtonClicked(object sender, EventArgs e)
    {
      ReplaceBulk();
    }

    void OnEditContentButtonClicked(object sender, EventArgs e)
    {
      EditContent();
    }

    /// <summary>
    /// A double-click in an asset list acts like the Replace button.
    /// </summary>
    void OnDblClkImageList(object sender, MouseEventArgs e)
    {
      Replace();
    }

    /// <summary>
    /// A double-click in the usage list acts like the Edit button.
    /// </summary>
    void OnDblClkUsageList(object sender, MouseEventArgs e)
    {
      EditContent();
    }

    void OnRowFormattingFileList(object sender, GridRowFormatEventArgs e)
    {
      if ((m_check_missing_only)?.Checked == false)
      {
        var mi = e.Item as MissingAssetsPage.AssetListTreeGridItem;
        if (null != mi)
        {
          if (!mi.Exists)
          {
            var c = System.Windows.Forms.ControlPaint.Light(SystemColors.Highlight.ToSystemDrawing(), 1.8f).ToEto();
            e.BackgroundColor = c;
          }
        }
      }
    }

    /// <summary>
    /// The filter is recomputed from the checkbox.
    /// </summary>
    void OnMissingOnlyChecked(object sender, EventArgs e)
    {
      m_filter = m_check_missing_only.Checked.GetValueOrDefault() ? AssetReportFilter.MissingOnly : AssetReportFilter.AllAssets;
      // Special case, add missing pages. If showing only missing and we had no missing, all
      // the set usage pages would've been removed.  If we're showing all, some may need to
      // be added back.

      AddPages();
      // The full refresh reapplies the filter to the recreated tabs and removes the empty ones
      // again.
      CompleteDisplayUpdate();
    }

    void OnContinueButtonClicked(object sender, EventArgs e)
    {
      // The tip is hidden before closing; Continue closes with a true result.
      m_tip.Visible = false;
      Close(true);
    }

    void OnAbortButtonClicked(object sender, EventArgs e)
    {
      m_tip.Visible = false;
      // Abort closes with a false result.
      Close(false);
    }

    /// <summary>
    /// Sums ItemCount over the asset tabs still present. The status bar pane is set to "Check" when
    /// any remain and to "Off" otherwise, and the document serial number goes with it.
    /// </summary>
    protected override void OnClosed(EventArgs e)
    {
      int totalCount = 0;

      foreach (var p in m_tabControl.Pages)
      {
        var page = p as MissingAssetsPage;

        if (null == page)
          continue;

        totalCount += page.ItemCount;
      }

      using (var window_args = new Rhino.Runtime.NamedParametersEventArgs())
      {
        window_args.Set("activateParam", totalCount > 0 ? "Check" : "Off");
        window_args.Set("doc", m_doc_sn);
        Rhino.UI.Internal.TabPanels.Controls.StatusBar.ActivateMissingAssetsPane(window_args);
      }

      base.OnClosed(e);
    }

    void UpdateIconAndText()
    {
      string resource = "";
      if (m_Success) resource = "success.ico";
      // Failure is checked after success, so it wins when both are set. With neither set, the icon
      // is cleared.
      if (m_Failure) resource = "failure.ico";

      if (!string.IsNullOrEmpty(resource))
      {
        // The icon name is the resource prefix plus the file name, loaded from the assembly that
        // holds the Icons class.
        m_icon.Image = DrawingUtilities.IconFromResource("Rhino.UI.Resources." + resource, new System.Drawing.Size(IconSize, IconSize),
          typeof(Rhino.Resources.Assets.Rhino.Eto.Icons).Assembly).ToEto(false);
      }
      else
        m_icon.Image = null;

      m_label_message.Text = m_Message;
    }

    /// <summary>
    /// Sets only the text and leaves the icon flags as they are.
    /// </summary>
    void SetMessage(string s)
    {
      m_Message = s;
      UpdateIconAndText();
    }

    /// <summary>
    /// Each action calls this first so a previous result's text and icon do not carry over.
    /// </summary>
    void ClearMessages()
    {
      m_tip.Visible = false;
      m_Message = "";
      m_Success = m_Failure = false;
      UpdateIconAndText();
    }

    /// <summary>
    /// Sets only the success flag. The message text is set separately.
    /// </summary>
    void SetSuccess()
    {
      m_Success = true;
      UpdateIconAndText();
    }

    void SetFailure()
    {
      m_Failure = true;
      UpdateIconAndText();
    }

    /// <summary>
    /// Switching tabs resets the status and shows the usage and button states for the new tab's
    /// selection.
    /// </summary>
    void OnTabPageIndexChanged(object sender, EventArgs e)
    {
      ClearMessages();
      DisplayUsageData();
      EnableDisableControls();
    }

    #endregion


  }
}
