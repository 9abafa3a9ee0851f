// Stand-in for the host's tab strip: a button per tab, in a row (top and bottom) or a column (left and right);
// clicking one selects its tab.
using System;
using System.Collections.Generic;
using Eto.Forms;

namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class BaseTabControl : Panel
  {
    readonly List<BaseTabControlItem> m_items = new List<BaseTabControlItem>();
    readonly StackLayout m_strip = new StackLayout { Spacing = 2 };
    int m_selected = -1;

    /// <summary>A strip that shows each tab's image (showImages) and text (showText); the other two switches are kept.</summary>
    public BaseTabControl(bool showImages, bool showText, bool allowClose, bool allowDrag)
    {
      ShowImages = showImages;
      ShowText = showText;
      AllowClose = allowClose;
      AllowDrag = allowDrag;
      Content = m_strip;
    }

    public bool ShowImages { get; }
    public bool ShowText { get; }
    public bool AllowClose { get; }
    public bool AllowDrag { get; }

    ControlBarDockLocation m_dock = ControlBarDockLocation.Top;
    /// <summary>The side the strip docks on: the tabs stand in a column on the left and right.</summary>
    public ControlBarDockLocation DockLocation
    {
      get => m_dock;
      set
      {
        m_dock = value;
        m_strip.Orientation = value == ControlBarDockLocation.Left || value == ControlBarDockLocation.Right ? Orientation.Vertical : Orientation.Horizontal;
      }
    }

    public IReadOnlyList<BaseTabControlItem> Items => m_items;

    public void Add(BaseTabControlItem item)
    {
      item.Owner = this;
      m_items.Add(item);
      var button = new Button { Text = ShowText || !ShowImages || item.Image == null ? item.Text : null, Image = ShowImages ? item.Image : null, ToolTip = item.ToolTip };
      button.Click += (s, e) => SelectedItemIndex = m_items.IndexOf(item);
      m_strip.Items.Add(button);
    }

    public event EventHandler SelectedItemChanged;

    /// <summary>The selected tab's index, -1 for none; selecting another tab raises SelectedItemChanged.</summary>
    public int SelectedItemIndex
    {
      get => m_selected;
      set
      {
        if (value < -1 || value >= m_items.Count) throw new ArgumentOutOfRangeException(nameof(value));
        if (m_selected == value) return;
        m_selected = value;
        SelectedItemChanged?.Invoke(this, EventArgs.Empty);
      }
    }

    public BaseTabControlItem SelectedItem => m_selected < 0 ? null : m_items[m_selected];
  }
}
