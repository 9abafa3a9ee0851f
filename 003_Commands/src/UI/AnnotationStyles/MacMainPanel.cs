/*
 * Lays out the annotation styles panel, with the navigation panel on the left, a style editing
 * panel on the right and a checkbox row below, and keeps the right panel showing the selected
 * style. While loaded, it handles the view model's selection changes, dimension style table events
 * and name changes of the shown style. Unloading removes these handlers and marks the view model
 * dirty, so the next load refreshes it. SetStylePanelDataContext is the one place the shown style
 * is swapped.
 */
using System;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects.Tables;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.UI.AnnotationStyles
{
  static class StandardLayout
  {
    public static Padding Padding => RhinoLayout.Padding(RhinoLayout.PaddingType.Default);
    public static Size Spacing => RhinoLayout.Spacing(RhinoLayout.SpacingType.Medium);
  }

  class MacMainPanel : Panel
  {
    readonly StylesViewModel m_styles;
    StyleViewModel m_name_changed_style;

    public MacMainPanel(StylesViewModel stylesViewModel)
    {
      Padding = new Padding(4, 0);
      DataContext = stylesViewModel;

      NavigationPanel = new NavigationPanel();
      var left = new TableLayout
      {
        Padding = new Padding(StandardLayout.Padding.Left, StandardLayout.Padding.Top, 0, StandardLayout.Padding.Bottom),
        Spacing = StandardLayout.Spacing,
        Rows = { new TableRow(NavigationPanel) { ScaleHeight = true } },
      };

      ActiveStylePanel = new StylePanel(stylesViewModel?.Document);
      Content = new TableLayout
      {
        Padding = new Padding(0, 0, 0, 15),
        Spacing = StandardLayout.Spacing,
        Rows =
        {
          new TableRow(left, ActiveStylePanel) { ScaleHeight = true },
          WindowsMainPanel.CheckBoxLayout()
        },
      };

      m_styles = stylesViewModel;
      // Runs before load, so the name-change handler is not attached here; OnLoad attaches it to
      // whatever style this picks.
      SetStylePanelDataContext(stylesViewModel, ActiveStylePanel);
    }

    NavigationPanel NavigationPanel { get; }

    internal StylePanel ActiveStylePanel { get; }

    protected override void OnLoad(EventArgs e)
    {
      base.OnLoad(e);
      if (!ReferenceEquals(m_styles, null))
      {
        m_styles.SelectionChanged += OnStylesSelectionChanged;
        RhinoDoc.DimensionStyleTableEvent += m_styles.OnDimensionStyleTableEvent;
        // Pairs with MarkDirty in OnUnLoad, so changes made while the panel was hidden are picked
        // up before the style panel is rebound.
        m_styles.RefreshIfDirty();
        SetStylePanelDataContext(m_styles, ActiveStylePanel);
      }
      if (m_name_changed_style != null)
        m_name_changed_style.NameChanged += OnSelectedStyleNameChanged;
    }

    protected override void OnUnLoad(EventArgs e)
    {
      base.OnUnLoad(e);
      if (!ReferenceEquals(m_styles, null))
      {
        m_styles.SelectionChanged -= OnStylesSelectionChanged;
        RhinoDoc.DimensionStyleTableEvent -= m_styles.OnDimensionStyleTableEvent;
        m_styles.MarkDirty();
      }
      if (m_name_changed_style != null)
        m_name_changed_style.NameChanged -= OnSelectedStyleNameChanged;
    }

    void OnStylesSelectionChanged(object sender, EventArgs args)
    {
      // An empty selection is replaced by the current style, or else the first one, and the method
      // returns without rebinding; only when neither exists does it fall through and clear the
      // panel.
      if (m_styles.SelectedItems.Count < 1)
      {
        var style = m_styles.Current ?? m_styles.AnnotationStyles[0];
        if (style != null)
        {
          m_styles.SelectedObjects = new object[] { style };
          return;
        }
      }
      SetStylePanelDataContext(m_styles, ActiveStylePanel);
    }


    void OnSelectedStyleNameChanged(object sender, EventArgs e)
    {
      // The row index comes from the filtered list, so a style that is filtered out gives -1 and
      // no row is reloaded.
      var row = m_styles.FilteredAnnotationStyles.IndexOf(m_name_changed_style);
      if (row >= 0)
        NavigationPanel.StylesGrid.ReloadData(row);
    }

    void SetStylePanelDataContext(StylesViewModel styles, StylePanel stylePanel)
    {
      if (styles == null)
      {
        stylePanel.DataContext = null;
        return;
      }

      var current_vm = stylePanel.StyleViewModel;
      // Pending edits of the outgoing style are written to the table first, and
      // DataContextIsChaning stays true on it until the new style is bound.
      if (StylesViewModel.UpdateOnSelectionChange && current_vm != null && current_vm.Modified)
        current_vm.UpdateStyleTable();
      if (current_vm != null)
        current_vm.DataContextIsChaning = true;
      var new_vm = styles.SelectedItems.Count == 1
      ? styles.SelectedItems[0]
      : null;

      // With no single selected item (none or several), macOS shows the current or first style
      // rather than an empty panel.
      if (new_vm == null && Rhino.Runtime.HostUtils.RunningOnOSX && styles.AnnotationStyles.Count > 0)
        new_vm = styles.Current ?? styles.AnnotationStyles[0];

      stylePanel.DataContext = new_vm;

      if (current_vm != null)
        current_vm.DataContextIsChaning = false;

      // The handler moves only while loaded; before load only the field changes and OnLoad
      // attaches it, so it is never attached twice.
      if (m_name_changed_style != new_vm)
      {
        if (Loaded && m_name_changed_style != null)
          m_name_changed_style.NameChanged -= OnSelectedStyleNameChanged;

        m_name_changed_style = new_vm;

        if (Loaded && new_vm != null)
          new_vm.NameChanged += OnSelectedStyleNameChanged;
      }
    }
  }
}
