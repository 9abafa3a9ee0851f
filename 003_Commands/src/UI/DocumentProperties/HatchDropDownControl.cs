using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;

namespace Commands.UI.DocumentProperties
{
  /// <summary>
  /// A drop-down of the document's hatch patterns (with or without the solid fill). Picking an
  /// entry raises OnSelectedHatchItemChanged; SetSelected shows an item without raising it.
  /// </summary>
  class HatchDropDownControl : DropDown
  {
    readonly List<HatchItem> m_items;
    bool m_setting;

    public HatchDropDownControl(RhinoDoc doc, bool showHatchSolid)
    {
      m_items = (doc?.HatchPatterns.Where(p => !p.IsDeleted && !p.IsReference) ?? Enumerable.Empty<HatchPattern>())
        .Where(p => showHatchSolid || p.FillType != HatchPatternFillType.Solid)
        .Select(p => new HatchItem { Name = p.Name, HatchPattern = p, HatchIndex = p.Index, GeneratePreview = true })
        .ToList();
      ItemTextBinding = Binding.Property((HatchItem i) => i.Name);
      DataStore = m_items;
      SelectedIndexChanged += (_, _) =>
      {
        if (m_setting)
          return;
        OnSelectedHatchItemChanged?.Invoke(this, EventArgs.Empty);
      };
    }

    /// <summary>The picked item: one of the list's own items.</summary>
    public HatchItem SelectedHatchItem => SelectedValue as HatchItem;

    public event EventHandler OnSelectedHatchItemChanged;
    /// <summary>Raised with the pattern under the pointer while the list is open (the stand-in
    /// platform has no pointer, so nothing raises it there).</summary>
    public event EventHandler<HatchPattern> OnHatchPatternHovered;

    /// <summary>Shows the list's entry of the item's pattern (found by table index, then by name).</summary>
    public void SetSelected(HatchItem item)
    {
      m_setting = true;
      SelectedValue = item == null ? null
        : m_items.FirstOrDefault(i => i.HatchIndex == item.HatchIndex && item.HatchIndex >= 0)
          ?? m_items.FirstOrDefault(i => i.Name == item.Name);
      m_setting = false;
    }
  }
}
