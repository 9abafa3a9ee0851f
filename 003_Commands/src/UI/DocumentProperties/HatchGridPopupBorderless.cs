using System;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI.Controls;

namespace Commands.UI.DocumentProperties
{
  /// <summary>
  /// The pop-up grid of the document's hatch patterns shown under a control. Picking a pattern
  /// closes it and raises Accepted with the picked item; closing it otherwise raises Cancelled.
  /// A second toggle while it is open closes it.
  /// </summary>
  static class HatchGridPopupBorderless
  {
    static FloatingForm s_popup;

    public static event EventHandler<HatchItem> Accepted;
    public static event EventHandler Cancelled;

    /// <summary>Whether the caller records an undo step for the pick.</summary>
    public static bool RecordUndo { get; private set; }

    public static bool IsOpen => s_popup != null;

    public static void TogglePopUp(RhinoDoc doc, HatchItem selectedItem, Control anchor, bool recordUndo)
    {
      if (s_popup != null)
      {
        s_popup.Close();
        return;
      }

      RecordUndo = recordUndo;
      var items = doc?.HatchPatterns.Where(p => !p.IsDeleted && !p.IsReference)
        .Select(p => (object)new HatchItem { Name = p.Name, HatchPattern = p, HatchIndex = p.Index, GeneratePreview = true })
        .ToList() ?? new System.Collections.Generic.List<object>();
      var grid = new HatchGrid(items, doc?.RuntimeSerialNumber ?? 0, selectedItem?.HatchPattern) { MinimumSize = new Size(240, 240) };
      var popup = new FloatingForm { Content = grid, ShowInTaskbar = false, Resizable = false, Owner = anchor?.ParentWindow };
      HatchItem accepted = null;
      grid.OnPatternsSelected += (_, patterns) =>
      {
        var pattern = patterns.LastOrDefault();
        if (pattern == null || ReferenceEquals(pattern, selectedItem?.HatchPattern))
          return;
        accepted = grid.HatchItems.OfType<HatchItem>().FirstOrDefault(i => ReferenceEquals(i.HatchPattern, pattern));
        popup.Close();
      };
      popup.Closed += (_, _) =>
      {
        s_popup = null;
        if (accepted != null)
          Accepted?.Invoke(null, accepted);
        else
          Cancelled?.Invoke(null, EventArgs.Empty);
      };
      s_popup = popup;
      if (anchor != null && anchor.ParentWindow != null)
        popup.Location = Point.Round(anchor.PointToScreen(new PointF(0, anchor.Height)));
      popup.Show();
    }
  }
}
