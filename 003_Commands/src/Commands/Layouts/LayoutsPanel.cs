/*
 * Builds the dockable layouts panel for one Rhino document: a button bar, a search box, a tree
 * grid and a status label, stacked in a table and bound to one view model. The view model is kept
 * in the document's runtime data, so every panel instance for that document shares it. Each button
 * commits any grid edit on mouse-down and calls a view model operation on mouse-up. The grid's
 * hooks follow the panel's load and unload, and its settings are saved when the panel closes or
 * hides, and also on unload under macOS.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.Resources;
using Eto.Serialization.Xaml;
using System.Linq.Expressions;
using System.Runtime.InteropServices;
using Rhino.Runtime;

namespace Commands.Commands.Layouts
{
  /// <summary>
  /// A panel to manage the document's layouts.
  /// </summary>
  [Guid("562BDA2A-184F-4B22-9607-79D992F28557")]
  public class LayoutsPanel : Panel, IPanel, IHelp
  {
    /// <summary>
    /// Relative help page path exposed through IHelp.
    /// </summary>
    public string HelpUrl => @"commands/layouts.htm";

    /// <summary>Returns the ID for this panel.</summary>
    public static Guid PanelId => typeof(LayoutsPanel).GUID;

    /// <summary>
    /// Panel ViewModel.
    /// </summary>
    private LayoutsPanelViewModel ViewModel { get; set; }

    /// <summary>
    /// Grid view controller.
    /// </summary>
    private LayoutTreeGridView Grid { get; set; }

    /// <summary>
    /// Default constructor.
    /// </summary>
    public LayoutsPanel(uint documentSerialNumber)
    {
      // A serial number that matches no open document yields null here, and the null-conditional
      // below then leaves ViewModel null.
      RhinoDoc rhinoDoc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      // GetValue returns the view model already stored under this type, or runs the factory once
      // and stores its result, so reopened panels for the same document reuse the same filter,
      // selection and state.
      ViewModel = rhinoDoc?.RuntimeData.GetValue(typeof(LayoutsPanelViewModel), (rhinoDoc) => new LayoutsPanelViewModel(rhinoDoc.RuntimeSerialNumber)) as LayoutsPanelViewModel;
      // Without a view model the panel returns with no Content, and PanelShown tries the lookup
      // again later.
      if (ViewModel == null) return;

      // Setting DataContext here lets the BindDataContext calls in the builder methods below
      // resolve against this view model through the control tree.
      DataContext = ViewModel;

      Content = CreatePanelLayout();
    }

    /// <summary>
    /// Create main panel content.
    /// </summary>
    private TableLayout CreatePanelLayout()
    {
      // The grid row is built here, and that step assigns Grid, which the button handlers and the
      // load, unload and dispose overrides rely on.
      Panel buttonPanel = CreateButtonPanel();
      SearchBox searchBox = CreateSearchBox();
      TableRow treeGridTableRow = CreateTreeGridTableRow();
      Label statusBar = CreateStatusBar();

      TableLayout layout = new RhinoPanelTableLayout();
      // Each cell is created with scaleWidth true, so every row stretches to the panel's width.
      layout.Rows.Add(new TableRow(new TableCell(buttonPanel, true)));
      layout.Rows.Add(new TableRow(new TableCell(searchBox, true)));
      // Only the grid row scales in height, so it takes all the extra vertical space while the
      // buttons, search box and status bar keep their natural height.
      layout.Rows.Add(new TableRow(new TableCell(treeGridTableRow, true)) { ScaleHeight = true });
      layout.Rows.Add(new TableRow(new TableCell(statusBar, true)));

      return layout;
    }

    /// <summary>
    /// Create button bar.
    /// </summary>
    private Panel CreateButtonPanel()
    {
      // Guard mirrors the constructor; without a view model there is nothing to bind the buttons
      // to.
      if (ViewModel == null) return null;

      // Fixed 22x22 cells with no padding, left-aligned, hold one icon button per action.
      ControlGridLayout buttonPanel = new ControlGridLayout()
      {
        ItemSize = new Size(22, 22),
        ItemPadding = new Padding(0),
        CenterAlign = false
      };

      // New layout has only one image and no Enabled binding, so it is always clickable.
      ImageToolTipButton newButton = new ImageToolTipButton
        (
        ResourceIds.Svg_Layouts16x16Svg,
        tooltip: LayoutsPanelViewModel.NewTooltip
        )
      {
        UseOverlayIcon = true,
      };
      // Work is split between events: mouse-down commits a pending rename in the grid, then
      // mouse-up runs the action against the committed data.
      newButton.MouseDown += OnButtonMouseDown;
      newButton.MouseUp += OnNewLayoutButtonMouseUp;
      buttonPanel.Items.Add(newButton);

      ImageToolTipButton copyButton = new ImageToolTipButton
        (
        ResourceIds.Svg_CopyLayout16x16Svg,
        ResourceIds.Svg_CopyLayout16x16GraySvg,
        LayoutsPanelViewModel.CopyTooltip
        );
      // Copy is enabled only while the view model's OneItemSelected is true.
      copyButton.BindDataContext(c => c.Enabled, (LayoutsPanelViewModel m) => m.OneItemSelected);
      copyButton.MouseDown += OnButtonMouseDown;
      copyButton.MouseUp += OnCopyLayoutButtonMouseUp;
      buttonPanel.Items.Add(copyButton);

      ImageToolTipButton newDetailButton = new ImageToolTipButton
        (
        ResourceIds.Svg_AddDetailView16x16Svg,
        ResourceIds.Svg_AddDetailView16x16GraySvg,
        LayoutsPanelViewModel.NewDetailTooltip
        );
      // Adding a detail depends on PageViewIsActiveView rather than on the grid selection.
      newDetailButton.BindDataContext(c => c.Enabled, (LayoutsPanelViewModel m) => m.PageViewIsActiveView);
      newDetailButton.MouseDown += OnButtonMouseDown;
      newDetailButton.MouseUp += OnNewDetailButtonMouseUp;
      buttonPanel.Items.Add(newDetailButton);

      ImageToolTipButton newGroupButton = new ImageToolTipButton
        (
        ResourceIds.Svg_LayoutGroups16x16Svg,
        tooltip: LayoutsPanelViewModel.NewLayoutGroupTooltip
        )
      {
        UseOverlayIcon = true
      };
      newGroupButton.MouseDown += OnButtonMouseDown;
      newGroupButton.MouseUp += OnNewGroupButtonMouseUp;
      buttonPanel.Items.Add(newGroupButton);

      ImageToolTipButton deleteButton = new ImageToolTipButton
        (
        ResourceIds.Svg_namedItemDeleteHotSvg,
        ResourceIds.Svg_namedItemDeleteGraySvg,
        LayoutsPanelViewModel.DeleteTooltip
        );
      // Delete, move up and move down each follow their own enabled flag computed by the view
      // model.
      deleteButton.BindDataContext(c => c.Enabled, (LayoutsPanelViewModel m) => m.DeletedEnabled);
      deleteButton.MouseDown += OnButtonMouseDown;
      deleteButton.MouseUp += OnDeleteButtonMouseUp;
      buttonPanel.Items.Add(deleteButton);

      ImageToolTipButton moveUpButton = new ImageToolTipButton
        (
        ResourceIds.Svg_namedItemUpHotSvg,
        ResourceIds.Svg_namedItemUpGraySvg,
        LayoutsPanelViewModel.MoveUpTooltip
        );
      moveUpButton.BindDataContext(c => c.Enabled, (LayoutsPanelViewModel m) => m.MoveUpEnabled);
      moveUpButton.MouseDown += OnButtonMouseDown;
      moveUpButton.MouseUp += OnMoveUpButtonMouseUp;
      buttonPanel.Items.Add(moveUpButton);

      ImageToolTipButton moveDownButton = new ImageToolTipButton
        (
        ResourceIds.Svg_namedItemDownHotSvg,
        ResourceIds.Svg_namedItemDownGraySvg,
        LayoutsPanelViewModel.MoveDownTooltip
        );
      moveDownButton.BindDataContext(c => c.Enabled, (LayoutsPanelViewModel m) => m.MoveDownEnabled);
      moveDownButton.MouseDown += OnButtonMouseDown;
      moveDownButton.MouseUp += OnMoveDownButtonMouseUp;
      buttonPanel.Items.Add(moveDownButton);

      ImageToolTipButton propertiesButton = new ImageToolTipButton
        (
        ResourceIds.Svg_LayoutProperties16x16Svg,
        ResourceIds.Svg_LayoutProperties16x16GraySvg,
        LayoutsPanelViewModel.PropertiesTooltip
        );
      // Properties is enabled only while OnePageItemSelected is true.
      propertiesButton.BindDataContext(c => c.Enabled, (LayoutsPanelViewModel m) => m.OnePageItemSelected);
      propertiesButton.MouseDown += OnButtonMouseDown;
      propertiesButton.MouseUp += OnPropertiesButtonMouseUp;
      buttonPanel.Items.Add(propertiesButton);


      // Print, import and help have no Enabled binding and stay available.
      ImageToolTipButton printButton = new ImageToolTipButton
        (
        ResourceIds.Svg_Print16x16Svg,
        tooltip: LayoutsPanelViewModel.PrintTooltip
        );
      printButton.MouseDown += OnButtonMouseDown;
      printButton.MouseUp += OnPrintButtonMouseUp;
      buttonPanel.Items.Add(printButton);

      ImageToolTipButton importLayoutButton = new ImageToolTipButton
        (
        ResourceIds.Svg_namedItemImportFrom3dmFileHotSvg,
        tooltip: LayoutsPanelViewModel.ImportTooltip
        );
      importLayoutButton.MouseDown += OnButtonMouseDown;
      importLayoutButton.MouseUp += OnImportLayoutsButtonMouseUp;
      buttonPanel.Items.Add(importLayoutButton);

      ImageToolTipButton helpButton = new ImageToolTipButton
        (
        ResourceIds.Svg_namedItemHelpSvg,
        tooltip: LayoutsPanelViewModel.HelpTooltip
        );
      helpButton.MouseDown += OnButtonMouseDown;
      helpButton.MouseUp += OnHelpButtonMouseUp;
      buttonPanel.Items.Add(helpButton);

      return buttonPanel;
    }

    /// <summary>
    /// Create search bar.
    /// </summary>
    private SearchBox CreateSearchBox()
    {
      if (ViewModel == null) return null;

      SearchBox searchBox = new SearchBox
      {
        PlaceholderText = LayoutsPanelViewModel.SearchPlaceholder
      };

      // The box's Text is pushed to FilterText only after the text-changing delay setting elapses,
      // and the true argument restarts that timer on each change, so filtering runs once typing
      // pauses; TwoWay also shows changes the view model makes to FilterText.
      searchBox.BindDataContext(
        Binding.Property<string>("Text").AfterDelay(Rhino.UI.Runtime.Settings.TextChangingEventsDelay, true),
        Binding.Property<string>("FilterText"),
        DualBindingMode.TwoWay);

      return searchBox;
    }

    /// <summary>
    /// Create tree view.
    /// </summary>
    private TableRow CreateTreeGridTableRow()
    {
      // Only reached after the constructor's null check, so the grid always receives a non-null
      // view model.
      Grid = new LayoutTreeGridView(ViewModel);

      return new TableRow(Grid) { ScaleHeight = true };
    }

    /// <summary>
    /// Create status bar.
    /// </summary>
    private Label CreateStatusBar()
    {
      if (ViewModel == null) return null;

      Label statusbar = new Label();

      // The label text follows StatusBarMessage one way, from the view model to the label.
      statusbar.TextBinding.BindDataContext((LayoutsPanelViewModel m) => m.StatusBarMessage);

      return statusbar;
    }

    /// <summary>
    /// Shared by every button in the bar.
    /// </summary>
    private void OnButtonMouseDown(object sender, MouseEventArgs args)
    {
      //If editing, commit the current edit before processing this button press.
      if (Grid != null && Grid.IsEditing)
        Grid.CommitEdit();
    }

    private void OnNewLayoutButtonMouseUp(object sender, MouseEventArgs args)
    {
      ViewModel?.CreateNewPageView();
    }

    private void OnCopyLayoutButtonMouseUp(object sender, MouseEventArgs args)
    {
      if (ViewModel != null)
      {
        // CopyPageLayout returns the grid row of the new copy, or a negative value when nothing
        // was copied.
        int newIndex = ViewModel.CopyPageLayout();

        // On success the grid takes focus and starts editing column 0 of the new row, so the copy
        // can be renamed straight away.
        if (newIndex >= 0)
        {
          Grid.Focus();
          Grid.BeginEdit(newIndex, 0);
        }
      }
    }

    private void OnNewDetailButtonMouseUp(object sender, MouseEventArgs args)
    {
      ViewModel?.CreateNewDetail();
    }

    private void OnNewGroupButtonMouseUp(object sender, MouseEventArgs args)
    {
      if (ViewModel != null)
      {
        // Stays -1 unless the view model reports the row of the new group.
        int newIndex = -1;
        //If no item is selected, create a new parent group above all groups.
        //If a group item is selected, create a sub group within that group.
        if (Grid.SelectedItem is ITreeGridItem selectedItem && selectedItem is GroupItem groupItem)
        {
          // The selected group's PageGroup becomes the parent, so the new group nests inside it.
          newIndex = ViewModel.CreateNewPageViewGroup(groupItem.PageGroup);
        }
        else
        {
          // Any other selection, a layout row included, is treated like no selection and creates a
          // top-level group.
          newIndex = ViewModel.CreateNewPageViewGroup(null);
        }

        // As with copy, the new group's row opens for renaming in column 0.
        if (newIndex >= 0)
        {
          Grid.Focus();
          Grid.BeginEdit(newIndex, 0);
        }
      }
    }

    private void OnDeleteButtonMouseUp(object sender, MouseEventArgs args)
    {
      ViewModel?.DeleteLayoutItems();
    }

    private void OnMoveUpButtonMouseUp(object sender, MouseEventArgs args)
    {
      // The first argument picks the direction: true moves the selected items up, false moves them
      // down.
      ViewModel?.MoveLayoutItemsUpDown(true, false);
    }

    private void OnMoveDownButtonMouseUp(object sender, MouseEventArgs args)
    {
      ViewModel?.MoveLayoutItemsUpDown(false, false);
    }

    private void OnPropertiesButtonMouseUp(object sender, MouseEventArgs args)
    {
      ViewModel?.ChangePageViewProperties();
    }

    private void OnPrintButtonMouseUp(object sender, MouseEventArgs args)
    {
      ViewModel?.PrintPageViews();
    }

    private void OnImportLayoutsButtonMouseUp(object sender, MouseEventArgs args)
    {
      ViewModel?.ImportPageViews();
    }

    private void OnHelpButtonMouseUp(object sender, MouseEventArgs args)
    {
      ViewModel?.Help();
    }

    #region EVENTS
    protected override void OnLoad(EventArgs e)
    {
      // Grid hooks are attached only while the panel is loaded, and OnUnLoad detaches them again.
      base.OnLoad(e);

      if (Grid != null)
        Grid.SetHooks(true);
    }

    /// <summary>Saves settings, and unsubscribes from events.</summary>
    protected override void OnUnLoad(EventArgs e)
    {
      // Unloading detaches the grid's hooks so it stops reacting to the view model while off
      // screen.
      base.OnUnLoad(e);

      if (Grid != null)
      {
        // Settings are saved on unload only under macOS; on other platforms that is left to
        // PanelClosing and PanelHidden.
        if (HostUtils.RunningOnOSX)
          Grid.SaveSettings();
        Grid.SetHooks(false);
      }
    }

    /// <summary>
    /// Null-conditional because Grid is never created when the constructor found no view model.
    /// </summary>
    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      //During panel closing, this is usually always called.
      Grid?.SaveSettings();
    }

    /// <summary>Called when a panel is hidden.</summary>
    public void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      //This doesn't always get called, for instance when closing without docking.
      Grid?.SaveSettings();
    }

    /// <summary>Called when a panel is shown.</summary>
    public void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      //Reconnect model to View if needed.
      if (ViewModel == null)
      {
        // Same lookup as the constructor, so a panel whose document was missing at construction
        // can still attach to its shared view model.
        RhinoDoc rhinoDoc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
        ViewModel = rhinoDoc?.RuntimeData.GetValue(typeof(LayoutsPanelViewModel), (rhinoDoc) => new LayoutsPanelViewModel(rhinoDoc.RuntimeSerialNumber)) as LayoutsPanelViewModel;
        if (ViewModel == null) return;
      }

      // DataContext is reassigned even when a view model already existed, which refreshes the
      // bindings of every child control.
      DataContext = ViewModel;
    }

    protected override void Dispose(bool disposing)
    {
      // Clearing the data store before the base dispose lets the grid let go of its tree items.
      if (Grid != null)
        Grid.DataStore = null;

      base.Dispose(disposing);
    }


    #endregion
  }
}
