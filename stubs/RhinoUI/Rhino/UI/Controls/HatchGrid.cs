// Stand-in for the host's grid of hatch pattern thumbnails: one row per item (a hatch pattern, or an object with a
// HatchPattern property), with selection, rename, insert and remove; previews are not drawn.
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;

namespace Rhino.UI.Controls
{
  public class HatchGrid : Panel
  {
    /// <summary>A thumbnail of the grid: the item and the title shown under it.</summary>
    public class Thumb
    {
      public object Item { get; set; }
      public string Title { get; set; }
    }

    /// <summary>Tells of a thumbnail renamed in the grid.</summary>
    public class ItemRenamedEventArgs : EventArgs
    {
      public Thumb thumb { get; set; }
      public string old_name { get; set; }
      public string new_name { get; set; }
    }

    readonly GridView m_grid = new GridView { ShowHeader = false };
    List<object> m_items = new List<object>();
    List<Thumb> m_thumbs = new List<Thumb>();
    bool m_selecting;

    public HatchGrid(List<object> items, uint documentSerialNumber, HatchPattern selectedPattern)
    {
      DocumentSerialNumber = documentSerialNumber;
      m_grid.Columns.Add(new GridColumn { DataCell = new TextBoxCell { Binding = Binding.Property((Thumb t) => t.Title) }, Editable = false });
      m_grid.SelectionChanged += (s, e) =>
      {
        if (m_selecting) return;
        OnPatternsSelected?.Invoke(this, SelectedPatterns);
      };
      m_grid.CellEdited += (s, e) =>
      {
        if (!(e.Item is Thumb thumb)) return;
        var old_name = PatternOf(thumb.Item)?.Name;
        if (old_name != thumb.Title) OnItemRenamedEvent?.Invoke(this, new ItemRenamedEventArgs { thumb = thumb, old_name = old_name, new_name = thumb.Title });
      };
      m_grid.KeyDown += (s, e) => { if (e.Key == Keys.Delete) OnDeleteKey?.Invoke(this, EventArgs.Empty); };
      Content = m_grid;
      HatchItems = items;
      SelectedPattern = selectedPattern;
    }

    public uint DocumentSerialNumber { get; }

    /// <summary>Whether the preview marks patterns scaled in page space (shared by every grid).</summary>
    public static bool DrawSpaceOverlayGlyph { get; set; } = true;
    /// <summary>Whether the preview outlines patterns in their colour (shared by every grid).</summary>
    public static bool DrawColorOutline { get; set; }

    /// <summary>Adds the patterns every document starts with that the document lacks (reset brings back deleted ones).</summary>
    public static void LoadDefaultHatchPatterns(RhinoDoc doc, bool reset) { doc?.HatchPatterns.LoadDefaultHatchPatterns(reset); }

    /// <summary>The picture of the "no pattern" row (blank: previews are not drawn).</summary>
    public static Bitmap GetNoneBitmap(Size size) => new Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height), PixelFormat.Format32bppRgba);

    public bool AllowRename { get => m_grid.Columns[0].Editable; set => m_grid.Columns[0].Editable = value; }
    public bool AllowMultiSelection { get => m_grid.AllowMultipleSelection; set => m_grid.AllowMultipleSelection = value; }
    public BorderType ScrollableBorder { get; set; } = BorderType.Bezel;

    public event EventHandler OnDeleteKey;
    public event EventHandler<List<HatchPattern>> OnPatternsSelected;
    public event EventHandler<ItemRenamedEventArgs> OnItemRenamedEvent;

    /// <summary>The items shown, in order.</summary>
    public List<object> HatchItems
    {
      get => m_items;
      set
      {
        m_items = value ?? new List<object>();
        Reload();
      }
    }

    static HatchPattern PatternOf(object item)
    {
      if (item is HatchPattern p) return p;
      return item?.GetType().GetProperty("HatchPattern")?.GetValue(item) as HatchPattern;
    }

    static string TitleOf(object item)
    {
      var name = item is HatchPattern ? null : item?.GetType().GetProperty("Name")?.GetValue(item) as string;
      return name ?? PatternOf(item)?.Name;
    }

    void Reload()
    {
      var selected = SelectedPatterns;
      m_thumbs = m_items.Select(i => new Thumb { Item = i, Title = TitleOf(i) }).ToList();
      m_selecting = true;
      m_grid.DataStore = m_thumbs;
      m_selecting = false;
      SetSelectedPatterns(selected);
    }

    public HatchPattern SelectedPattern
    {
      get => SelectedPatterns.LastOrDefault();
      set => SetSelectedPatterns(value == null ? new HatchPattern[0] : new[] { value });
    }

    /// <summary>The patterns of the selected items.</summary>
    public List<HatchPattern> SelectedPatterns => m_grid.SelectedRows.Where(r => r >= 0 && r < m_thumbs.Count).Select(r => PatternOf(m_thumbs[r].Item)).Where(p => p != null).ToList();

    /// <summary>Selects the items of the patterns (matched by object, or by table index and name).</summary>
    public void SetSelectedPatterns(IEnumerable<HatchPattern> patterns)
    {
      var wanted = (patterns ?? new HatchPattern[0]).Where(p => p != null).ToList();
      var rows = new List<int>();
      for (int i = 0; i < m_thumbs.Count; i++)
      {
        var p = PatternOf(m_thumbs[i].Item);
        if (p != null && wanted.Any(w => ReferenceEquals(w, p) || (w.Index == p.Index && w.Name == p.Name))) rows.Add(i);
      }
      m_grid.UnselectAll();
      foreach (var r in rows) m_grid.SelectRow(r);
      if (!m_selecting) OnPatternsSelected?.Invoke(this, SelectedPatterns);
    }

    /// <summary>Shows only these items (in this order).</summary>
    public void SetVisibleHatchItems(System.Collections.IEnumerable items) { HatchItems = items?.Cast<object>().ToList(); }

    public void InsertHatchItem(object item, int index)
    {
      m_items.Insert(Math.Max(0, Math.Min(index, m_items.Count)), item);
      Reload();
    }

    public void RemoveHatchItem(object item)
    {
      if (m_items.Remove(item)) Reload();
    }

    /// <summary>Shows the item's current name.</summary>
    public void UpdateHatchItem(object item)
    {
      var thumb = m_thumbs.FirstOrDefault(t => ReferenceEquals(t.Item, item));
      if (thumb == null) return;
      thumb.Title = TitleOf(item);
      m_grid.ReloadData(m_thumbs.IndexOf(thumb));
    }

    /// <summary>Rebuilds the previews (nothing is drawn by the stand-in; the titles are read again).</summary>
    public void RefreshPreviewImages() { Reload(); }
    public void ReloadPatternPreviews() { Reload(); }
  }
}
