/*
 * A borderless pop-up that shows a search box above a list of names and lets the user narrow the
 * list and pick one. Each filter change rebuilds the list from the names containing the filter
 * text, ignoring case. m_matches maps each shown row back to its index in the full name list. Up
 * and Down move the highlight, Escape closes, and Enter, activation or a user selection passes the
 * row to Pick. Selection changes made by code are fenced with m_updating_list and
 * m_code_selected_row so they are not mistaken for user picks.
 */
using System;
using System.Collections.Generic;
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels.Controls;
using Rhino.UI.Theme;

namespace Commands.UI
{
  partial class BlockNameFilterPopUp : BorderlessPopUpForm
  {
    /// <summary>
    /// Caps the pop-up height so a long list scrolls inside it; the height calculation counts each
    /// row as 21 units.
    /// </summary>
    const int MaximumVisibleRows = 12;
    const int RowHeight = 21;

    readonly List<string> m_names;
    readonly int m_initial_index;
    /// <summary>
    /// Maps rows to names: m_matches[row] is the index into m_names of the name shown at that row.
    /// </summary>
    readonly List<int> m_matches = new List<int>();
    readonly SearchBox m_filter;
    readonly ListBox m_list;
    /// <summary>
    /// Set while code changes the list selection, so OnListSelectedIndexChanged ignores the
    /// resulting event.
    /// </summary>
    bool m_updating_list;
    /// <summary>
    /// The row most recently selected by code; a change event that reports this row is not treated
    /// as a user pick.
    /// </summary>
    int m_code_selected_row = -1;

    public int PickedIndex { get; private set; } = -1;

    public int PreferredHeight
    {
      get
      {
        // Clamps the row count to 1..12, so 30 names give 12 rows and 0 names give 1; with 12
        // rows, a 24-high filter and 1 padding on each side the height is 2 + 24 + 252 + 2 = 280.
        int count = Math.Max(1, Math.Min(m_names.Count, MaximumVisibleRows));
        var filter_size = m_filter.GetPreferredSize();
        int filter_height = (int)Math.Ceiling(filter_size.Height);
        return Padding.Vertical + filter_height + (count * RowHeight) + 2;
      }
    }

    public BlockNameFilterPopUp(List<string> names, int initialIndex, string filterText) : base(false)
    {
      m_names = names;
      m_initial_index = initialIndex;

      this.UseRhinoStyle();
      Padding = new Padding(1);
      // With 1 unit of padding, this background shows as a one-unit border around the content.
      BackgroundColor = ThemeSettings.Content.Entry.Enabled.Border;

      m_filter = new SearchBox
      {
        Text = filterText,
        PlaceholderText = Localization.LocalizeString("Search", 2508)
      };
      m_filter.TextChanged += OnFilterTextChanged;
      m_filter.KeyDown += OnFilterKeyDown;

      m_list = new ListBox { Border = BorderType.None };
      m_list.SelectedIndexChanged += OnListSelectedIndexChanged;
      m_list.Activated += OnListActivated;
      m_list.KeyDown += OnListKeyDown;

      var layout = new TableLayout();
      layout.Rows.Add(m_filter);
      layout.Rows.Add(new TableRow(m_list) { ScaleHeight = true });
      Content = layout;

      Shown += OnPopUpShown;
      // Fills the list and sets its initial selection before the pop-up is shown.
      UpdateList();
    }

    void OnPopUpShown(object sender, System.EventArgs e)
    {
      m_filter.Focus();
      // Moves the caret to the end so further typing appends to a seeded character, e.g. 'w' then
      // 'a' gives 'wa'.
      m_filter.CaretIndex = m_filter.Text.Length;
    }

    void OnFilterTextChanged(object sender, System.EventArgs e)
    {
      UpdateList();
    }

    void OnFilterKeyDown(object sender, KeyEventArgs e)
    {
      if (HandleNavigationKey(e.Key))
        e.Handled = true;
    }

    void OnListKeyDown(object sender, KeyEventArgs e)
    {
      if (HandleNavigationKey(e.Key))
      {
        e.Handled = true;
        return;
      }

      // A printable key typed while the list has focus goes into the filter instead, and its
      // TextChanged event then rebuilds the list.
      if (BlockNameDropDown.IsSearchCharacter(e))
      {
        e.Handled = true;
        m_filter.Focus();
        m_filter.Text += e.KeyChar;
        m_filter.CaretIndex = m_filter.Text.Length;
      }
    }

    bool HandleNavigationKey(Keys key)
    {
      switch (key)
      {
        case Keys.Down:
          MoveSelection(1);
          return true;
        case Keys.Up:
          MoveSelection(-1);
          return true;
        case Keys.Enter:
          Pick(m_list.SelectedIndex);
          return true;
        case Keys.Escape:
          Close();
          return true;
        default:
          return false;
      }
    }

    void OnListSelectedIndexChanged(object sender, System.EventArgs e)
    {
      if (m_updating_list)
        return;

      int index = m_list.SelectedIndex;
      // Only a selection that differs from the row set by code counts as a user pick.
      if (index >= 0 && index != m_code_selected_row)
        Pick(index);
    }

    void OnListActivated(object sender, System.EventArgs e)
    {
      Pick(m_list.SelectedIndex);
    }

    void UpdateList()
    {
      string filter = m_filter.Text ?? string.Empty;
      var filtered_names = new List<string>();
      m_matches.Clear();

      for (int i = 0; i < m_names.Count; i++)
      {
        if (filter.Length == 0 || m_names[i].IndexOf(filter, System.StringComparison.OrdinalIgnoreCase) >= 0)
        {
          m_matches.Add(i);
          filtered_names.Add(m_names[i]);
        }
      }

      // With no filter, the drop-down's current item is preselected, e.g. initial index 5 gives
      // row 5. With a filter, or if that item is absent, the first match is selected. With no
      // matches the row stays -1.
      int selection_row = filter.Length == 0
        ? m_matches.IndexOf(m_initial_index)
        : -1;
      if (selection_row < 0 && filtered_names.Count > 0)
        selection_row = 0;

      // The selection is set inside the fence so the change is not taken as a pick.
      m_updating_list = true;
      m_code_selected_row = selection_row;
      m_list.DataStore = filtered_names;
      m_list.SelectedIndex = selection_row;
      m_updating_list = false;
    }

    void MoveSelection(int step)
    {
      if (m_matches.Count == 0)
        return;

      // Clamped to the list ends with no wrap: Up on row 0 stays at 0, Down on the last row stays
      // there, and Down with no selection (-1) goes to 0.
      int row = Math.Max(0, Math.Min(m_matches.Count - 1, m_list.SelectedIndex + step));
      m_updating_list = true;
      m_code_selected_row = row;
      m_list.SelectedIndex = row;
      m_updating_list = false;
    }
  }
}
