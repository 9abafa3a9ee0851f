/*
 * Shows the filtered annotation styles in a grid with a Current radio column and a name column,
 * and keeps the grid's row selection in step with the view model's SelectedObjects both ways.
 * Grid-to-model changes go through OnSelectionChanged, and model-to-grid changes go through
 * SelectViewModelRows on data context change, load and PropertyChanged. The m_setting_selection
 * flag stops each direction echoing the other. Handlers on the view model exist only while loaded.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects.Tables;
using Rhino.Runtime;
using Rhino.UI;
using System;
using System.ComponentModel;
using System.Linq;
using static Rhino.UI.Localization;

namespace Commands.UI.AnnotationStyles
{
  class StylesGridView : GridView
  {
    StylesViewModel m_styles;
    bool m_was_unloaded;
    bool m_setting_selection;

    public StylesGridView()
    {
      ShowHeader = true;
      AllowMultipleSelection = HostUtils.RunningOnWindows; // Mac does IsDefault not Checked state for styles

      Columns.Add(new GridColumn
      {
        HeaderText = LocalizeString("Current", 1134),
        DataCell = new CurrentCheckBoxCell(),
        AutoSize = true,
        Resizable = false,
        Editable = true
      });

      Columns.Add(new GridColumn
      {
        HeaderText = LocalizeString("Annotation Styles", 1135),
        DataCell = new TextBoxCell() { Binding = Binding.Delegate<StyleViewModel, string>(m => m.Name) },
        Resizable = false,
        AutoSize = true,
        Sortable = false,
        Editable = false
      });

      // Selection binding is one way only; pushes from the view model are handled by
      // SelectViewModelRows, and the grid's own selection goes to the view model in
      // OnSelectionChanged.
      this.BindDataContext(c => c.DataStore, (StylesViewModel m) => m.FilteredAnnotationStyles, DualBindingMode.OneWay);
      this.BindDataContext(c => c.SelectedItems, (StylesViewModel m) => m.SelectedObjects, DualBindingMode.OneWay);
    }

    protected override void OnSelectionChanged(EventArgs e)
    {
      base.OnSelectionChanged(e);
      // A selection set from the view model is not sent back to it.
      if (!m_setting_selection && m_styles != null && ReferenceEquals(DataStore, m_styles.FilteredAnnotationStyles))
        m_styles.SelectedObjects = SelectedItems.ToArray();
    }

    protected override void OnDataContextChanged(EventArgs e)
    {
      base.OnDataContextChanged(e);

      var styles = DataContext as StylesViewModel;
      // Handlers move only when the view model object changes, and only while loaded; before load,
      // OnLoad subscribes instead.
      if (!ReferenceEquals(styles, m_styles))
      {
        if (Loaded)
          UnsubscribeStyles();
        m_styles = styles;
        if (Loaded)
          SubscribeStyles();
      }
      if (styles != null)
        SelectViewModelRows(styles);
    }

    protected override void OnLoad(EventArgs e)
    {
      base.OnLoad(e);
      SubscribeStyles();

      if (m_styles != null)
      {
        // While unloaded, StyleModified was not handled, so on reload every row is redrawn to show
        // edits that were missed.
        if (m_was_unloaded && ReferenceEquals(DataStore, m_styles.FilteredAnnotationStyles) && m_styles.FilteredAnnotationStyles.Count > 0)
          ReloadData(Enumerable.Range(0, m_styles.FilteredAnnotationStyles.Count));

        SelectViewModelRows(m_styles);
      }

      m_was_unloaded = false;
    }

    protected override void OnUnLoad(EventArgs e)
    {
      base.OnUnLoad(e);
      UnsubscribeStyles();
      m_was_unloaded = true;
    }

    void SubscribeStyles()
    {
      if (m_styles == null)
        return;

      m_styles.StyleModified += OnStyleModified;
      m_styles.PropertyChanged += OnStylesPropertyChanged;
    }

    void UnsubscribeStyles()
    {
      if (m_styles == null)
        return;

      m_styles.StyleModified -= OnStyleModified;
      m_styles.PropertyChanged -= OnStylesPropertyChanged;
    }

    void OnStyleModified(object sender, StylesViewModel.StyleModifiedEventArgs args)
    {
      // A null Styles or a style outside the filtered list gives -1, and nothing is reloaded.
      var row = args.Styles?.FilteredAnnotationStyles.IndexOf(args.Style) ?? -1;
      if (row >= 0)
        ReloadData(row);
    }

    void OnStylesPropertyChanged(object sender, PropertyChangedEventArgs args)
    {
      if (ReferenceEquals(m_styles, null))
        return;

      if (args.PropertyName == nameof(StylesViewModel.SelectedObjects) ||
          args.PropertyName == nameof(StylesViewModel.FilteredAnnotationStyles))
        SelectViewModelRows(m_styles);
    }

    void SelectViewModelRows(StylesViewModel styles)
    {
      // Set while this method assigns SelectedRows, so a selection event raised during that
      // assignment cannot re-enter.
      if (m_setting_selection)
        return;

      // When the grid is still bound to another list, indices from the view model's list would
      // point at the wrong rows.
      if (!ReferenceEquals(DataStore, styles.FilteredAnnotationStyles))
        return;

      // For example, selected styles at filtered indices 3 and 1 plus one filtered out give rows
      // [1, 3].
      var rows = styles.SelectedItems
        .Select(item => styles.FilteredAnnotationStyles.IndexOf(item))
        .Where(row => row >= 0)
        .OrderBy(row => row)
        .ToArray();

      // If the grid already has rows 1 and 3 selected, in any order, nothing is assigned and no
      // selection event is raised.
      if (SelectedRows.OrderBy(row => row).SequenceEqual(rows))
        return;

      // The finally block clears the flag even if the assignment throws, so later selections still
      // reach the view model.
      m_setting_selection = true;
      try
      {
        SelectedRows = rows;
      }
      finally
      {
        m_setting_selection = false;
      }
    }

    /// <summary>
    /// Shows a centered radio button per row, checked one-way from IsCurrentStyle; clicking it does
    /// not write back through this binding.
    /// </summary>
    class CurrentCheckBoxCell : CustomCell
    {
      protected override Control OnCreateCell(CellEventArgs args)
      {
        var cb = new RadioButton();
        cb.BindDataContext(c => c.Checked, (StyleViewModel m) => m.IsCurrentStyle, DualBindingMode.OneWay);
        return TableLayout.AutoSized(cb, centered: true);
      }
    }
  }
}
