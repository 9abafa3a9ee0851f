/*
 * Lays out and paints a treemap of the audit entries held by the view model. Each rectangle's area
 * follows its byte size and its color follows its object or component type. UpdateTreemap turns
 * ViewModel.AuditEntries into a size-sorted Element tree kept in m_allElements, while Elements
 * holds the children of the current expand root. DisplayTreeMap groups items below a size
 * threshold, splits the rest into nested slices with GetSlice, turns those into pixel rectangles
 * with GetRectangles, stores them in Rectangles and has Draw paint them from cached gradients,
 * brushes and hatch tiles. Clicks, hover tooltips, context menus, breadcrumbs and expansion all
 * read or rebuild Rectangles and the expand stack. ViewModel must be set before UpdateTreemap, and
 * nothing is drawn or hit-tested until DisplayTreeMap has run through UpdateSize or a direct call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI;

namespace Commands.Commands.Audit3dmFile
{
  /// <summary>
  /// A treemap shows information with a hierarchy inside  rectangles. The rectangles are colored and their size represents a value.
  /// See <see href="https://en.wikipedia.org/wiki/Treemapping"/> for more information.
  /// </summary>
  public class TreeMapView : Panel
  {
    /// <summary>
    /// Backing field for ViewModel; handlers are attached to whichever model it holds, so it is
    /// only changed through the property setter.
    /// </summary>
    private AuditViewModel m_viewModel;

    /// <summary>
    /// The setter detaches the old model's handlers before attaching the new one's, so setting the
    /// same instance again still leaves exactly one subscription per event. Setting null, as
    /// DisposeResources does, only detaches.
    /// </summary>
    public AuditViewModel ViewModel
    {
      get => m_viewModel;
      set
      {
        if (m_viewModel != null)
        {
          // Unsubscribing first keeps a replaced model from calling back into this view after the
          // swap.
          m_viewModel.SelectedEntryChanged -= OnSelectedEntryChanged;
          m_viewModel.ExpandRequested -= ExpandIntoElement;
          m_viewModel.EntryDetailsUpdated -= OnEntryDetailsUpdated;
          // Any buffered ids came from the old model; clearing them stops a later flush from
          // looking them up in the new model.
          StopDetailFlushTimer();
          m_pendingDetailIds.Clear();
        }

        m_viewModel = value;

        if (m_viewModel != null)
        {
          m_viewModel.SelectedEntryChanged += OnSelectedEntryChanged;
          m_viewModel.ExpandRequested += ExpandIntoElement;
          m_viewModel.EntryDetailsUpdated += OnEntryDetailsUpdated;
        }
      }
    }

    /// <summary>
    /// Detail updates are batched rather than applied one by one: each id goes into a set, and a
    /// 0.25 second timer flushes the whole set once. Several updates for the same id in one
    /// interval collapse into one entry because the buffer is a HashSet.
    /// </summary>
    private void OnEntryDetailsUpdated(Guid id)
    {
      if (id == Guid.Empty) return;

      // Guid.Empty was rejected above, so only real ids reach the buffer.
      m_pendingDetailIds.Add(id);

      if (m_detailFlushTimer == null)
      {
        // The timer is created lazily on the first update and reused afterwards. Eto's UITimer
        // interval is in seconds, so 0.25 means a quarter second.
        m_detailFlushTimer = new UITimer { Interval = 0.25 };
        m_detailFlushTimer.Elapsed += (_, _) => FlushDetailUpdates();
      }

      // The flag makes Start run once per batch; FlushDetailUpdates clears it through
      // StopDetailFlushTimer, so the next update after a flush starts a fresh batch.
      if (m_detailTimerRunning) return;

      m_detailTimerRunning = true;
      m_detailFlushTimer.Start();
    }

    /// <summary>
    /// The running flag is cleared before stopping so OnEntryDetailsUpdated will start the timer
    /// again on its next call. The null-conditional call lets this run before the timer exists.
    /// </summary>
    private void StopDetailFlushTimer()
    {
      m_detailTimerRunning = false;
      m_detailFlushTimer?.Stop();
    }

    /// <summary>Runs on the UI thread: apply all buffered details and repaint once. Never marshals per entry.</summary>
    private void FlushDetailUpdates()
    {
      // A tick with an empty buffer just stops the timer, so an idle view does not keep ticking.
      if (m_pendingDetailIds.Count == 0)
      {
        StopDetailFlushTimer();
        return;
      }

      // Snapshot the buffered status columns, then apply them to the rectangles and element models and repaint once.
      Dictionary<Guid, (bool, bool, bool)> statuses = new Dictionary<Guid, (bool, bool, bool)>(m_pendingDetailIds.Count);
      // Ids whose entry can no longer be found, or any id when no view model is attached, are left
      // out of the snapshot and silently dropped.
      foreach (Guid id in m_pendingDetailIds)
      {
        AuditEntry entry = ViewModel?.FindAuditEntryById(id);
        if (entry != null)
          statuses[id] = (entry.IsValid, entry.IsHidden, entry.IsLocked);
      }

      // The buffer is emptied and the timer stopped before the statuses are applied, so updates
      // that arrive later start a new batch instead of being lost.
      m_pendingDetailIds.Clear();
      StopDetailFlushTimer();

      if (statuses.Count == 0) return;

      // Statuses go to three places: the painted rectangles, the full element tree and the current
      // root's list. ExpandToLevel rebuilds Elements from m_allElements, so stale flags there
      // would return after navigation.
      bool changedAny = ApplyStatusToRectangles(statuses);
      // The non-short-circuit |= makes every pass run even after an earlier one reported a change.
      // When Elements holds the same instances as m_allElements, this second pass finds nothing
      // left to change.
      changedAny |= ApplyStatusToElements(m_allElements, statuses);
      changedAny |= ApplyStatusToElements(Elements, statuses);

      // Repaints once, and only when some flag actually changed and the drawable exists and is not
      // disposed.
      if (changedAny && TreeMapDrawable is { IsDisposed: false })
        TreeMapDrawable.Invalidate();
    }

    /// <summary>
    /// Copies each buffered flag onto every rectangle with a matching id and assigns a flag only
    /// when it differs. It returns true if any assignment happened, and false when no layout exists
    /// yet.
    /// </summary>
    private bool ApplyStatusToRectangles(Dictionary<Guid, (bool IsValid, bool IsHidden, bool IsLocked)> statuses)
    {
      if (Rectangles == null) return false;

      bool changed = false;
      foreach (SliceRectangle<string> rect in Rectangles)
      {
        // Rectangles whose id is not in this batch keep their current flags.
        if (!statuses.TryGetValue(rect.Id, out (bool IsValid, bool IsHidden, bool IsLocked) status)) continue;

        if (rect.IsValid != status.IsValid)
        {
          rect.IsValid = status.IsValid;
          changed = true;
        }

        if (rect.IsHidden != status.IsHidden)
        {
          rect.IsHidden = status.IsHidden;
          changed = true;
        }

        if (rect.IsLocked != status.IsLocked)
        {
          rect.IsLocked = status.IsLocked;
          changed = true;
        }
      }

      return changed;
    }

    /// <summary>
    /// Walks the whole element tree depth first, because an updated id can sit at any depth. It
    /// descends into SubElements whether or not the parent itself matched, and a null list ends
    /// that branch with false.
    /// </summary>
    private static bool ApplyStatusToElements(List<Element<string>> elements,
      Dictionary<Guid, (bool IsValid, bool IsHidden, bool IsLocked)> statuses)
    {
      if (elements == null) return false;

      bool changed = false;
      foreach (Element<string> element in elements)
      {
        if (statuses.TryGetValue(element.Id, out (bool IsValid, bool IsHidden, bool IsLocked) status))
        {
          if (element.IsValid != status.IsValid)
          {
            element.IsValid = status.IsValid;
            changed = true;
          }

          if (element.IsHidden != status.IsHidden)
          {
            element.IsHidden = status.IsHidden;
            changed = true;
          }

          if (element.IsLocked != status.IsLocked)
          {
            element.IsLocked = status.IsLocked;
            changed = true;
          }
        }

        // Child changes are OR-ed in so a change deep in the tree is reported by the top call.
        changed |= ApplyStatusToElements(element.SubElements, statuses);
      }

      return changed;
    }

    // Byte threshold for aggregating small items at the current expand root. Computed during DisplayTreeMap
    // and pushed to the ViewModel.
    public long RuntimeSmallerItemsThreshold { get; private set; }

    /// <summary>
    /// Fixed starting size: 945 by 690 minus the padding on both sides, which with m_padding of 10
    /// gives 925 by 670.
    /// </summary>
    public Size InitialSize
    {
      get
      {
        int width = 945 - m_padding * 2;
        int height = 690 - m_padding * 2;
        return new Size(width, height);
      }
    }

    /// <summary>
    /// Side length in pixels used to size the grouping threshold (12 x 12 = 144 square pixels) and
    /// the tile size of the hatch patterns.
    /// </summary>
    public const int MinClickableSize = 12;
    private int m_padding = 10;
    public const double MinDrawableArea = 250_000;
    /// <summary>
    /// Ids of the rectangles picked by successive left clicks; an empty list means the next click
    /// starts a new selection instead of drilling down.
    /// </summary>
    private List<Guid> SelectionPath { get; set; } = [];
    // Cumulative size fraction taken into the first part at each split; the remaining items go into the second part.
    private const double MinSliceRatio = 0.35;
    /// <summary>
    /// Breadcrumb levels from outermost to innermost; the last entry names the current expand root,
    /// and an empty stack means the full tree is shown.
    /// </summary>
    private List<ExpandLevel> m_expandStack = new();

    /// <summary>
    /// One breadcrumb level: the element id to re-expand and the text shown for it.
    /// </summary>
    private class ExpandLevel
    {
      public Guid ElementId { get; set; }
      public string Name { get; set; }
    }

    /// <summary>
    /// Elements below the current expand root, sorted by size descending; at the root this is the
    /// very list held in m_allElements.
    /// </summary>
    private List<Element<string>> Elements { get; set; }
    private List<SliceRecord> SliceRecords { get; set; }
    private Drawable TreeMapDrawable { get; set; }
    /// <summary>
    /// Bounds of the yellow selection highlight; Rectangle.Empty means nothing is highlighted.
    /// </summary>
    private Rectangle SelectionRectangle { get; set; }
    private int SelectionRectangleBorderThickness => 4;
    /// <summary>
    /// Flattened layout from the last DisplayTreeMap, in pre-order: a parent's rectangle comes
    /// before the rectangles nested inside it. Null means no layout yet, and the painting and
    /// hit-testing code returns early.
    /// </summary>
    private List<SliceRectangle<string>> Rectangles { get; set; }
    internal static readonly Color SmallerItemsColor = OpenColor.Gray6;
    internal static readonly Color UserDataColor = OpenColor.Grape4;
    /// <summary>
    /// Per-color caches filled through EnsureRenderCachesForColor. Draw indexes these dictionaries
    /// directly, so any color a rectangle can carry needs an entry added beforehand.
    /// </summary>
    private Dictionary<Color, Bitmap> GradientBitmaps { get; set; }
    private Dictionary<Color, SolidBrush> SolidBrushes { get; set; }
    /// <summary>
    /// Each TextureBrush tiles its pattern bitmap, so a brush and its bitmap are created together
    /// and disposed together.
    /// </summary>
    private Bitmap InvalidHatchPattern { get; set; }
    private TextureBrush InvalidHatchBrush { get; set; }
    private Bitmap HiddenHatchPattern { get; set; }
    private TextureBrush HiddenHatchBrush { get; set; }
    private Bitmap LockedHatchPattern { get; set; }
    private TextureBrush LockedHatchBrush { get; set; }

    /// <summary>
    /// Id of the highlighted rectangle; it is kept separately from SelectionRectangle so a relayout
    /// can find the new bounds for the same id.
    /// </summary>
    private Guid? SelectedRectangleId { get; set; }

    /// <summary>
    /// Ids reported by EntryDetailsUpdated that are waiting for the next batched flush.
    /// </summary>
    private readonly HashSet<Guid> m_pendingDetailIds = [];
    private UITimer m_detailFlushTimer;
    private bool m_detailTimerRunning;

    // Hover tooltip
    private UITimer m_hoverTimer;
    /// <summary>
    /// The tooltip window currently shown, or null; HideHoverTooltip closes it.
    /// </summary>
    private TreeMapObjectTooltip m_hoverTooltip;
    // The rectangle the shown tooltip belongs to, so MouseMove can tell whether the pointer moved within
    // that same rectangle (tooltip stays) or onto a new one (tooltip drops + restarts the dwell).
    private SliceRectangle<string> m_hoverShownRect;
    /// <summary>
    /// Pointer position from the latest move, read by the dwell timer when it fires rather than the
    /// position at the time it was started.
    /// </summary>
    private PointF m_lastHoverLocation;
    private const double HoverDelaySeconds = 0.5;

    private const int InvalidWarningGlyphMinSide = 32;
    private const int InvalidWarningGlyphMaxSize = 48;

    /// <summary>
    /// Initializes a new instance of the <see cref="TreeMapView"/> class.
    /// </summary>
    public TreeMapView()
    {
      // Until UpdateTreemap replaces Content, the panel shows only a black placeholder of
      // InitialSize.
      Content = new DynamicLayout
      {
        Rows =
        {
          new DynamicRow(DrawBackground(), null),
          null
        }
      };

      // The caches are created before any color is added, because EnsureRenderCachesForColor reads
      // them.
      GradientBitmaps = new Dictionary<Color, Bitmap>();
      SolidBrushes = new Dictionary<Color, SolidBrush>();

      // Pre-builds a gradient and a brush for the color of every defined enum value, so the
      // lookups in Draw find their entries.
      foreach (ObjectType here in Enum.GetValues(typeof(ObjectType)))
        EnsureRenderCachesForColor(GetColorForObjectType(here));

      foreach (ModelComponentType there in Enum.GetValues(typeof(ModelComponentType)))
        EnsureRenderCachesForColor(GetColorForModelComponentType(there));

      // Colors that GetColorForElement or other code can use outside the two enum-based maps.
      EnsureRenderCachesForColor(SmallerItemsColor);
      EnsureRenderCachesForColor(UserDataColor);
      EnsureRenderCachesForColor(OpenColor.Orange7);

      // The three overlays use distinct 12 x 12 tiles so invalid, hidden and locked can be told
      // apart when several apply to one rectangle.
      InvalidHatchPattern = CreateInvalidHatchPattern();
      InvalidHatchBrush = new TextureBrush(InvalidHatchPattern);

      HiddenHatchPattern = CreateHiddenHatchPattern();
      HiddenHatchBrush = new TextureBrush(HiddenHatchPattern);

      LockedHatchPattern = CreateLockedHatchPattern();
      LockedHatchBrush = new TextureBrush(LockedHatchPattern);
    }

    /// <summary>
    /// Adds a gradient bitmap and a solid brush for a color, at most once per color.
    /// </summary>
    private void EnsureRenderCachesForColor(Color color)
    {
      // Many types share a color, for example Gray4 for None, Curve, Detail and others, and
      // Dictionary.Add would throw on a duplicate key.
      if (GradientBitmaps.ContainsKey(color)) return;

      GradientBitmaps.Add(color, GetGradientBitMapWithColor(color));
      SolidBrushes.Add(color, new SolidBrush(color));
    }

    /// <summary>
    /// Disposes the cached bitmaps, brushes and timers, closes any shown tooltip and detaches from the view model.
    /// </summary>
    public void DisposeResources()
    {
      // The flush timer is stopped before disposal and the field nulled, so the later ViewModel =
      // null, which stops the timer again, skips it through the null-conditional call.
      StopDetailFlushTimer();
      m_detailFlushTimer?.Dispose();
      m_detailFlushTimer = null;

      // Null checks let this run more than once; the second call finds empty dictionaries and null
      // fields.
      if (GradientBitmaps != null)
      {
        foreach (Bitmap bitmap in GradientBitmaps.Values)
          bitmap?.Dispose();

        GradientBitmaps.Clear();
      }

      if (SolidBrushes != null)
      {
        foreach (SolidBrush brush in SolidBrushes.Values)
          brush?.Dispose();

        SolidBrushes.Clear();
      }

      InvalidHatchBrush?.Dispose();
      InvalidHatchBrush = null;
      InvalidHatchPattern?.Dispose();
      InvalidHatchPattern = null;

      HiddenHatchBrush?.Dispose();
      HiddenHatchBrush = null;
      HiddenHatchPattern?.Dispose();
      HiddenHatchPattern = null;

      LockedHatchBrush?.Dispose();
      LockedHatchBrush = null;
      LockedHatchPattern?.Dispose();
      LockedHatchPattern = null;

      // Stop the hover timer and close any shown tooltip
      CancelHover();
      // The Elapsed handler is removed before disposing so a late tick cannot reach a disposed
      // timer.
      if (m_hoverTimer != null)
      {
        m_hoverTimer.Elapsed -= OnHoverTimerElapsed;
        m_hoverTimer.Dispose();
        m_hoverTimer = null;
      }

      // Detach from the view model events
      ViewModel = null;
    }

    /// <summary>
    /// Builds the placeholder surface used by the constructor before any treemap exists.
    /// </summary>
    private Control DrawBackground()
    {
      return new Drawable
      {
        Size = InitialSize,
        BackgroundColor = Colors.Black
      };
    }

    private GraphicsPath CreatePath()
    {
      GraphicsPath path = new GraphicsPath();
      path.MoveTo(new Point(10, 10));
      path.LineTo(new Point(20, 90));
      path.LineTo(new Point(10, 60));
      path.LineTo(new Point(90, 80));
      path.LineTo(new Point(60, 30));

      return path;
    }

    /// <summary>
    /// Creates the treemap Drawable and wires its handlers only on the first call; later calls
    /// reuse it and wrap it in a new padded layout. UpdateTreemap calls this on every refresh, so
    /// the null check keeps handlers from being attached twice.
    /// </summary>
    public Control Treemap()
    {
      if (TreeMapDrawable == null)
      {
        TreeMapDrawable = new Drawable { Size = InitialSize };
        TreeMapDrawable.Paint += OnDrawablePaint;
        // Resizing relays out only when a layout already exists; UpdateTreemap nulls Rectangles,
        // so the first layout after it has to come from UpdateSize or a direct DisplayTreeMap
        // call.
        TreeMapDrawable.SizeChanged += (sender, e) =>
        {
          if (Rectangles != null)
          {
            // A zero width or height would give a zero map area and rectangles with no size, so
            // those size changes are ignored.
            if (TreeMapDrawable.Size.Width > 0 && TreeMapDrawable.Size.Height > 0)
            {
              // The rectangles are about to move, so a shown tooltip would point at the wrong
              // place.
              CancelHover();
              DisplayTreeMap(TreeMapDrawable);
              RefreshSelectionRectangle();
              TreeMapDrawable.Invalidate();
            }
          }
        };

        // Hover tooltip: MouseMove only restarts a dwell timer; the content is built only after the pointer rests.
        m_hoverTimer = new UITimer { Interval = HoverDelaySeconds };
        m_hoverTimer.Elapsed += OnHoverTimerElapsed;
        TreeMapDrawable.MouseMove += OnDrawableHoverMove;
        TreeMapDrawable.MouseLeave += (sender, e) => CancelHover();
        // Handles only the Alternate (right) button; selection with other buttons is done by the
        // MouseDown handler that LogEvents attaches, and both handlers run on each press.
        TreeMapDrawable.MouseDown += (sender, e) =>
        {
          // A click hides the tooltip so it does not linger over the item
          CancelHover();

          if (e.Buttons != MouseButtons.Alternate)
          {
            return;
          }

          if (Rectangles == null) return;

          // A right click inside the already selected rectangle keeps that selection, even when a
          // smaller rectangle lies under the pointer, and opens the menu for it.
          if (SelectedRectangleId.HasValue)
          {
            SliceRectangle<string> selectedRect = Rectangles.FirstOrDefault(r => r.Id == SelectedRectangleId.Value);
            if (selectedRect != null)
            {
              Rectangle selectedScreenRect = new Rectangle(selectedRect.X, selectedRect.Y, selectedRect.Width, selectedRect.Height);
              if (selectedScreenRect.Contains((Point)e.Location))
              {
                m_rightClickSelectedId = selectedRect.Id;
                if (Platform.Supports<ContextMenu>())
                {
                  ContextMenu contextMenu = BuildContextMenu(selectedRect.Id);
                  if (contextMenu != null && contextMenu.Items.Count > 0)
                  {
                    contextMenu.Show(TreeMapDrawable, e.Location);
                    e.Handled = true;
                  }
                }
                // Returns even when no menu could be shown, so a right click on the selection
                // never changes it.
                return;
              }
            }
          }

          // Rectangles is in pre-order, so the first rectangle containing the point is the
          // outermost one under the pointer; that one is selected and given the menu.
          for (int i = 0; i < Rectangles.Count; i++)
          {
            SliceRectangle<string> rect = Rectangles[i];
            Rectangle screenRect = new Rectangle(rect.X, rect.Y, rect.Width, rect.Height);
            if (screenRect.Contains((Point)e.Location))
            {
              m_rightClickSelectedId = rect.Id;
              // The Guid overload only highlights the rectangle: it leaves SelectionPath as it is
              // and does not report the selection to the view model.
              SelectRectangleInTree(rect.Id);

              if (Platform.Supports<ContextMenu>())
              {
                ContextMenu contextMenu = BuildContextMenu(rect.Id);
                if (contextMenu != null && contextMenu.Items.Count > 0)
                {
                    contextMenu.Show(TreeMapDrawable, e.Location);
                    e.Handled = true;
                }
              }

              break;
            }
          }
        };

        // Besides logging, LogEvents attaches the left-click selection handler, so it must run
        // once for this drawable.
        LogEvents(TreeMapDrawable);
      }

      // A new layout is built on each call, while the Drawable inside it is the single instance
      // created above.
      DynamicLayout treeMapLayout = new DynamicLayout
      {
        Padding = new Padding(m_padding, m_padding),
        Spacing = new Size(5, 5)
      };

      treeMapLayout.Add(TreeMapDrawable, true, true);

      return treeMapLayout;
    }

    // Runs on every mouse move over the treemap. Only restarts the dwell timer -- no drawing, no model read.
    private void OnDrawableHoverMove(object sender, MouseEventArgs e)
    {
      if (Rectangles == null)
      {
        CancelHover();
        return;
      }

      // Stored here because the dwell timer reads the position only when it fires.
      m_lastHoverLocation = e.Location;

      // While a tooltip is shown, moves inside its rectangle change nothing, so small movements do
      // not make it flicker.
      if (m_hoverShownRect != null)
      {
        // Pointer still on the tooltipped rectangle -> keep the tooltip
        if (new Rectangle(m_hoverShownRect.X, m_hoverShownRect.Y, m_hoverShownRect.Width, m_hoverShownRect.Height).Contains((Point)e.Location))
          return;

        // Pointer moved off the tooltipped rectangle: drop it and start a fresh dwell for the new location
        HideHoverTooltip();
      }

      // Stop followed by Start restarts the interval, so the timer fires only once the pointer has
      // rested for HoverDelaySeconds (0.5 s) after the last move.
      m_hoverTimer?.Stop();
      m_hoverTimer?.Start();
    }

    // Fires ~0.5s after the pointer stops. Hit-test, build the content once, show it.
    private void OnHoverTimerElapsed(object sender, EventArgs e)
    {
      // The timer is stopped first so it acts as a one-shot: one tooltip per pause of the pointer.
      m_hoverTimer?.Stop();

      // A tick can arrive after the layout was cleared or the drawable disposed; there is nothing
      // to hit-test then.
      if (Rectangles == null || TreeMapDrawable == null || TreeMapDrawable.IsDisposed) return;

      // Never show the tooltip while the window is deactivated
      if (!Application.Instance.IsActive) return;

      // Picks the smallest rectangle under the stored position, the most specific item, rather
      // than its enclosing table or layer.
      SliceRectangle<string> hit = HitTest(m_lastHoverLocation);

      if (hit == null) return;

      Control content = BuildHoverContent(hit);

      if (content == null) return;

      // Replace any stale tooltip, then show a fresh one above the item
      HideHoverTooltip();

      // The tooltip is a separate window, so the drawable-relative point is converted to screen
      // coordinates.
      PointF screenPoint = TreeMapDrawable.PointToScreen(m_lastHoverLocation);
      m_hoverTooltip = new TreeMapObjectTooltip(content);
      m_hoverTooltip.ShowAt(screenPoint, ParentWindow);
      // Remembered so OnDrawableHoverMove can keep the tooltip while the pointer stays inside this
      // rectangle.
      m_hoverShownRect = hit;
    }

    // Smallest rectangle containing the point, which is the most specific one.
    private SliceRectangle<string> HitTest(PointF location)
    {
      // Scans every rectangle and keeps the one with the smallest area that contains the point.
      // With a table of 200 x 100 (20,000) and an object of 50 x 40 (2,000) both under the
      // pointer, the object is returned; null means the point is in no rectangle.
      if (Rectangles == null) return null;

      SliceRectangle<string> best = null;
      long bestArea = long.MaxValue;
      Point p = (Point)location;

      foreach (SliceRectangle<string> rect in Rectangles)
      {
        if (!new Rectangle(rect.X, rect.Y, rect.Width, rect.Height).Contains(p)) continue;

        // The area is computed in long so a very large drawable cannot overflow int.
        long area = (long)rect.Width * rect.Height;
        // Strict less-than keeps the earlier rectangle on equal areas, which in pre-order is the
        // outer one.
        if (area < bestArea)
        {
          bestArea = area;
          best = rect;
        }
      }

      return best;
    }

    // Content for the hover tooltip: [icon][Name] then Type/Size detail rows and status rows.
    private Control BuildHoverContent(SliceRectangle<string> rect)
    {
      // Builds the tooltip body: an icon and bold name, a Type row when known, a Size row, then
      // one row per status that is set.
      if (rect == null) return null;

      // Size comes straight from the element model
      Element<string> element = rect.Slice?.Elements?.FirstOrDefault();
      // A rectangle without a slice element shows a size of 0 bytes.
      long sizeInBytes = element?.SizeInBytes ?? 0;

      // Resolve the audit entry for the name, type and statuses (invalid / hidden / locked)
      AuditEntry entry = ViewModel?.FindAuditEntryById(rect.Id)
                         ?? ViewModel?.FindSyntheticLayerEntry(rect.Id);

      // Values come from the audit entry when one is found (a regular entry, or a synthetic layer
      // entry when the object table is organized by layer); otherwise from the rectangle and its
      // element.
      string name;
      string typeName;
      Eto.Drawing.Image icon;
      bool invalid;
      bool hidden;
      bool locked;

      if (entry != null)
      {
        name = DisplayNameForEntry(entry, rect.Id);
        typeName = FileNavigatorTreeGridView.FriendlyTypeName(entry);
        icon = FileNavigatorTreeGridView.GetBaseImageForEntry(entry);
        invalid = !entry.IsValid;
        hidden = entry.IsHidden;
        locked = entry.IsLocked;
      }
      else
      {
        // No audit entry: fall back to the element text or the id
        name = !string.IsNullOrEmpty(element?.Object) ? element.Object : rect.Id.ToString();
        typeName = null;
        icon = Audit3dmFileIcons.Audit3dmFileIcon.WithSize(new Size(24, 24));
        invalid = !rect.IsValid;
        hidden = rect.IsHidden;
        locked = rect.IsLocked;
      }

      // Without a view model the size falls back to the N0 format, e.g. 1234567 becomes 1,234,567
      // with the separator of the current culture.
      string size = ViewModel != null
        ? ViewModel.FormatSize(sizeInBytes)
        : string.Format("{0:N0}", sizeInBytes);

      // A name wider than 250 pixels at its preferred size is switched to word wrap at a fixed
      // width of 250, so long names grow the tooltip downwards rather than sideways.
      Label nameLabel = new Label
      {
        Text = name,
        Font = SystemFonts.Bold()
      };

      // Wrap long names at a fixed width
      if (nameLabel.GetPreferredSize().Width > 250)
      {
        // Word wrapping only takes effect once the width is fixed on the next line.
        nameLabel.Wrap = WrapMode.Word;
        nameLabel.Width = 250;
      }

      StackLayout nameRow = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Spacing = 8,
        VerticalContentAlignment = VerticalAlignment.Center,
        Items =
        {
          new ImageView { Image = icon, Size = new Size(24, 24) },
          nameLabel
        }
      };

      TableLayout detailTable = new TableLayout { Spacing = new Eto.Drawing.Size(10, 2) };

      // The fallback path leaves typeName null, so items without an audit entry get no Type row.
      if (!string.IsNullOrEmpty(typeName))
      {
        detailTable.Rows.Add(new TableRow(
          HoverFieldLabel(Rhino.UI.Localization.LocalizeString("Type", 3981)),
          new Label { Text = typeName }));
      }

      detailTable.Rows.Add(new TableRow(
        HoverFieldLabel(Rhino.UI.Localization.LocalizeString("Size", 3982)),
        new Label { Text = size }));

      StackLayout stack = new StackLayout
      {
        Orientation = Orientation.Vertical,
        Spacing = 6,
        HorizontalContentAlignment = HorizontalAlignment.Left,
        Items = { nameRow, detailTable }
      };

      // Status rows follow a fixed order: invalid, hidden, locked; an item with all three flags
      // gets three rows.
      if (invalid)
        stack.Items.Add(HoverStatusRow(Audit3dmFileIcons.WarningIcon, Rhino.UI.Localization.LocalizeString("Invalid", 3983)));
      if (hidden)
        stack.Items.Add(HoverStatusRow(Audit3dmFileIcons.HiddenIcon, Rhino.UI.Localization.LocalizeString("Hidden", 3984)));
      if (locked)
        stack.Items.Add(HoverStatusRow(Audit3dmFileIcons.LockedIcon, Rhino.UI.Localization.LocalizeString("Locked", 3985)));

      return stack;
    }

    /// <summary>
    /// Field captions use the disabled text color so they read as labels next to their values.
    /// </summary>
    private static Label HoverFieldLabel(string text)
    {
      return new Label
      {
        Text = text,
        TextColor = SystemColors.DisabledText
      };
    }

    /// <summary>
    /// A null badge gives an empty 16 x 16 image, so the text still lines up with the other rows.
    /// </summary>
    private static Control HoverStatusRow(Eto.Drawing.Icon badge, string text)
    {
      StackLayout row = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Spacing = 6,
        VerticalContentAlignment = VerticalAlignment.Center
      };

      row.Items.Add(new ImageView
      {
        Image = badge?.WithSize(new Size(16, 16)),
        Size = new Size(16, 16)
      });
      row.Items.Add(new Label { Text = text });

      return row;
    }

    /// <summary>
    /// Closes the tooltip if one is shown and always forgets the tooltipped rectangle, so the next
    /// move starts a fresh dwell.
    /// </summary>
    private void HideHoverTooltip()
    {
      if (m_hoverTooltip != null)
      {
        m_hoverTooltip.Close();
        m_hoverTooltip = null;
      }

      m_hoverShownRect = null;
    }

    // Stop the timer and drop any shown tooltip
    private void CancelHover()
    {
      // Stopping the timer as well keeps a pending dwell from opening a tooltip after the
      // cancellation.
      m_hoverTimer?.Stop();
      HideHoverTooltip();
    }

    /// <summary>
    /// Collects the ids of the layer nodes of the object table organized by layer, so the treemap can
    /// draw them differently.
    /// </summary>
    private static void AddSyntheticLayerIds(List<AuditEntry> nodes, HashSet<Guid> ids)
    {
      // Recurses only through Layer nodes, collecting layers and their sub-layers; objects below a
      // layer are not visited, so only layer ids are marked as synthetic.
      if (nodes == null) return;

      foreach (AuditEntry node in nodes)
      {
        if (node.ModelComponentType == ModelComponentType.Layer)
        {
          ids.Add(node.Id);
          AddSyntheticLayerIds(node.Children, ids);
        }
      }
    }

    /// <summary>
    /// Rebuilds everything from ViewModel.AuditEntries, which must be non-null. It marks synthetic
    /// layers, builds the element tree, resets navigation to the root and tells the view model,
    /// then rebuilds the breadcrumb bar and Content. Rectangles is left null for the next layout.
    /// </summary>
    public void UpdateTreemap()
    {
      SliceRecords = new List<SliceRecord>();
      SelectionRectangle = Rectangle.Empty;

      HashSet<Guid> syntheticLayerIds = new();

      // Recursive builder: the depth starts at 0 for top-level entries and grows by one per level,
      // and each level is sorted by size descending. Object holds the byte count as text, which
      // the tooltip shows as a name when an item has no audit entry.
      List<Element<string>> BuildElements(List<AuditEntry> entries, int depth)
      {
        List<Element<string>> elements = new List<Element<string>>();
        foreach (AuditEntry entry in entries)
        {
          // IsSyntheticLayer reads syntheticLayerIds, so AddSyntheticLayerIds must have filled it
          // before BuildElements runs.
          Element<string> element = new Element<string>
          {
            Id = entry.Id,
            SizeInBytes = entry.SizeInBytes,
            Object = entry.SizeInBytes.ToString(),
            ObjectType = entry.ObjectType,
            ModelComponentType = entry.ModelComponentType,
            RenderContentKind = entry.RenderContentKind,
            Depth = depth,
            IsSyntheticLayer = syntheticLayerIds.Contains(entry.Id),
            IsUserData = entry.IsUserData,
            IsValid = entry.IsValid,
            IsHidden = entry.IsHidden,
            IsLocked = entry.IsLocked,
            SubElements = entry.Children != null && entry.Children.Count > 0
              ? BuildElements(entry.Children, depth + 1).OrderByDescending(e => e.SizeInBytes).ToList()
              : new List<Element<string>>()
          };
          elements.Add(element);
        }
        // Sorting descending matters downstream: GetElementsForSlice takes items in list order, so
        // the largest items get the first split.
        return elements.OrderByDescending(e => e.SizeInBytes).ToList();
      }

      // When the object table is organized by layer, replace it with an entry whose children are the layer nodes.
      List<AuditEntry> topLevelEntries = new List<AuditEntry>();
      // Only the object table, and only with OrganizeObjectTableByLayer on, is replaced; every
      // other entry is used as it is.
      foreach (AuditEntry entry in ViewModel.AuditEntries)
      {
        if (entry.TCODE == 0x10000013u && ViewModel.OrganizeObjectTableByLayer) // object table
        {
          List<AuditEntry> layerEntries = ViewModel.GetObjectTableOrganizedByLayer();

          // When the layer view returns no layers, the object table is not added to the top level
          // at all.
          if (layerEntries.Count > 0)
          {
            AddSyntheticLayerIds(layerEntries, syntheticLayerIds);

            // The replacement keeps the table's id and name but takes its size as the sum of the
            // layer nodes, so its rectangle matches what its children cover.
            AuditEntry synthetic = new AuditEntry
            {
              Id = entry.Id,
              TCODE = entry.TCODE,
              Name = entry.Name,
              IsTable = entry.IsTable,
              IsValid = entry.IsValid,
              SizeInBytes = layerEntries.Sum(e => e.SizeInBytes),
              Children = layerEntries,
              HasDetailedData = true
            };

            topLevelEntries.Add(synthetic);
          }
        }
        else
        {
          topLevelEntries.Add(entry);
        }
      }

      // The synthetic layer ids were collected in the loop above, before the tree that reads them
      // is built.
      Elements = BuildElements(topLevelEntries, 0);
      // The full tree and the current root start out as the same list; expansion later points
      // Elements at sub-lists of it.
      m_allElements = Elements;
      // Navigation is reset to the root, so any breadcrumb levels from the previous tree are
      // dropped.
      m_expandStack.Clear();
      m_expandRootId = null;
      ViewModel?.NotifyExpandRootChanged(null);

      m_breadcrumbBar = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        VerticalContentAlignment = VerticalAlignment.Center,
        Spacing = 4,
        Padding = new Padding(m_padding, 8, m_padding, 0),
        Height = 30
      };

      UpdateBreadcrumbs();

      // Clearing the layout makes painting and hit-testing stop until DisplayTreeMap runs against
      // the new tree.
      Rectangles = null;

      // The breadcrumb bar sits above the treemap; the trailing null row takes any extra height.
      Content = new DynamicLayout
      {
        Rows =
        {
          m_breadcrumbBar,
          new DynamicRow(Treemap(), null),
          null
        }
      };
    }

    /// <summary>
    /// Returns copies of the elements where items smaller than runtimeThreshold, and listed by the
    /// view model under the parent's smaller-items id, are merged into one extra element with that
    /// id. With threshold 1000 and listed children A 5000, B 800 and C 300, the result is A, then
    /// "2 smaller items" of 1100 bytes holding B and C. Lists of more than one child are handled
    /// the same way recursively.
    /// </summary>
    private List<Element<string>> BuildAggregatedElements(List<Element<string>> elements, Guid? parentId, long runtimeThreshold)
    {
      // With zero or one element the original list, holding the original instances, is returned
      // unchanged.
      if (elements == null || elements.Count <= 1)
        return elements; // nothing to aggregate, keep the original element instances

      Guid smallerItemsId;

      bool hasSmallerItemsChildren;

      // The root level has no parent id and uses FileAuditor.RootSmallerItemsId; nested levels
      // look their group id up in ParentToSmallerItemsId.
      if (parentId.HasValue)
      {
        hasSmallerItemsChildren = ViewModel.ParentToSmallerItemsId.TryGetValue(parentId.Value, out smallerItemsId);
      }
      else
      {
        smallerItemsId = FileAuditor.RootSmallerItemsId;
        hasSmallerItemsChildren = ViewModel.SmallerItemsIds.Contains(smallerItemsId);
      }

      // The set stays null when no group exists for this parent, and then no element counts as
      // small.
      HashSet<Guid> smallerItemsChildIdSet = null;
      if (hasSmallerItemsChildren)
      {
        List<Guid> childIds;
        if (ViewModel.SmallerItemsChildIds.TryGetValue(smallerItemsId, out childIds))
          smallerItemsChildIdSet = new HashSet<Guid>(childIds);
      }

      List<Element<string>> keepers = new List<Element<string>>();
      List<Element<string>> aggregated = new List<Element<string>>();
      long aggregatedSize = 0;

      // Each element is copied, small or not, because the copy gets a re-aggregated SubElements
      // list; assigning that to an original would change the shared tree in m_allElements.
      foreach (Element<string> e in elements)
      {
        // Only items that actually fall below the threshold go into the Smaller Items rectangle.
        bool isSmallItem = smallerItemsChildIdSet != null
                          && smallerItemsChildIdSet.Contains(e.Id)
                          && e.SizeInBytes < runtimeThreshold;

        if (isSmallItem)
        {
          aggregatedSize += e.SizeInBytes;
          // The element is listed by the view model and below the threshold, so its copy becomes a
          // child of the grouped element instead of a sibling.
          aggregated.Add(new Element<string>
          {
            Id = e.Id,
            SizeInBytes = e.SizeInBytes,
            Object = e.Object,
            ObjectType = e.ObjectType,
            ModelComponentType = e.ModelComponentType,
            RenderContentKind = e.RenderContentKind,
            Depth = e.Depth,
            IsSyntheticLayer = e.IsSyntheticLayer,
            IsUserData = e.IsUserData,
            IsValid = e.IsValid,
            IsHidden = e.IsHidden,
            IsLocked = e.IsLocked,
            SubElements = e.SubElements != null && e.SubElements.Count > 1
              ? BuildAggregatedElements(e.SubElements, e.Id, runtimeThreshold)
              : e.SubElements
          });
        }
        else
        {
          // Larger or unlisted elements stay at this level as copies with the same flags.
          Element<string> keeper = new Element<string>
          {
            Id = e.Id,
            SizeInBytes = e.SizeInBytes,
            Object = e.Object,
            ObjectType = e.ObjectType,
            ModelComponentType = e.ModelComponentType,
            RenderContentKind = e.RenderContentKind,
            Depth = e.Depth,
            IsSyntheticLayer = e.IsSyntheticLayer,
            IsUserData = e.IsUserData,
            IsValid = e.IsValid,
            IsHidden = e.IsHidden,
            IsLocked = e.IsLocked,
            SubElements = e.SubElements != null && e.SubElements.Count > 1
              ? BuildAggregatedElements(e.SubElements, e.Id, runtimeThreshold)
              : e.SubElements
          };
          keepers.Add(keeper);
        }
      }

      // The grouped element is created only when at least one item was merged, so no empty group
      // rectangle appears.
      if (aggregated.Count > 0 && hasSmallerItemsChildren)
      {
        // The group takes the depth of its siblings so border widths and depth sorting treat it as
        // one of them.
        int childDepth = elements.Count > 0 ? elements[0].Depth : 0;

        // The group gets the id that the view model uses for it, so selection, expansion and the
        // context menu can recognize this rectangle.
        keepers.Add(new Element<string>
        {
          Id = smallerItemsId,
          SizeInBytes = aggregatedSize,
          Object = $"{aggregated.Count} smaller items",
          ObjectType = ObjectType.None,
          ModelComponentType = ModelComponentType.Unset,
          Depth = childDepth,
          SubElements = aggregated.OrderByDescending(e => e.SizeInBytes).ToList()
        });
      }

      // Sorting again places the group among its siblings by its summed size.
      return keepers.OrderByDescending(e => e.SizeInBytes).ToList();
    }

    /// <summary>
    /// Lays out the current Elements for the given size. It derives the grouping threshold from the
    /// share of bytes that one 12 x 12 square of screen stands for, groups the small items, builds
    /// the slice tree and stores the resulting rectangles. It also publishes the threshold on this
    /// view and on the view model.
    /// </summary>
    public void DisplayTreeMap(Drawable drawable, Size? layoutSize = null)
    {
      // layoutSize lets a caller lay out for a size it has just assigned instead of reading
      // drawable.Size.
      Size size = layoutSize ?? drawable.Size;

      int screenWidth = size.Width;
      int screenHeight = size.Height;

      // The total covers only the current root's elements, so after an expansion the threshold
      // shrinks with the bytes on screen.
      long totalBytes = Elements?.Sum(e => e.SizeInBytes) ?? 0;
      // The area is computed in double so a large drawable cannot overflow int.
      double mapArea = screenWidth * (double)screenHeight;

      long runtimeThreshold = 0;

      // With no area or no bytes the threshold stays 0, and since no size is below 0, nothing is
      // grouped.
      if (mapArea > 0 && totalBytes > 0)
      {
        // Items that would cover less than one minimum clickable square are aggregated
        const double minClickableArea = MinClickableSize * MinClickableSize;

        // Bytes per pixel times 144 pixels. For 1,000,000 bytes on 925 x 670 (619,750 pixels):
        // 1,000,000 x 144 / 619,750 = 232.35, rounded up to 233, so listed items under 233 bytes
        // are grouped.
        runtimeThreshold = (long)Math.Ceiling(totalBytes * minClickableArea / mapArea);
      }

      // m_expandRootId tells BuildAggregatedElements which parent's group applies at this level;
      // null means the file root.
      List<Element<string>> aggregatedElements = BuildAggregatedElements(Elements, m_expandRootId, runtimeThreshold);

      RuntimeSmallerItemsThreshold = runtimeThreshold;

      if (ViewModel != null)
        ViewModel.RuntimeSmallerItemsThreshold = runtimeThreshold;

      // The layout covers one pixel less than the drawable on each axis; a 925 x 670 drawable
      // gives 924 x 669.
      int availableWidth = screenWidth - 1;
      int availableHeight = screenHeight - 1;
      // The first split runs along the longer side, here horizontally because 924 >= 669.
      bool isHorizontalSplit = availableWidth >= availableHeight;

      // A total size of 1 makes the top slice fill the whole area; MinSliceRatio decides where
      // each list is cut in two.
      Slice<string> slice = GetSlice(aggregatedElements, 1, MinSliceRatio, isHorizontalSplit);

      Rectangles = GetRectangles(slice, availableWidth, availableHeight).ToList();

      // Black shows through gaps between rectangles and around areas left uncovered by rounding.
      if (drawable.BackgroundColor != Colors.Black)
       drawable.BackgroundColor = Colors.Black;
    }

    private void OnDrawablePaint(object sender, PaintEventArgs pe)
    {
      Draw(pe.Graphics);
    }

    /// <summary>
    /// Paints in passes, and their order matters: fills in pre-order so children cover their
    /// parents, then hatch overlays over all fills, then thin borders, then thicker borders for the
    /// top levels, then the outer frame, and last the selection highlight on top.
    /// </summary>
    private void Draw(Graphics g)
    {
      // No layout yet: nothing is painted, and the black background shows.
      if (Rectangles == null) return;

      using (Pen p = new Pen(Colors.Black, 1))
      {
        // Minimum sides for borders and gradients, scaled by the screen factor
        Screen screen = ParentWindow?.Screen ?? Screen.PrimaryScreen;
        // Without a parent window or screen the scale falls back to 1.
        float dpiScale = screen?.Scale ?? 1f;

        // The minimum sides are divided by the screen scale; at scale 2, borders need 4 units
        // instead of 8 and gradients 1.5 instead of 3.
        float borderMinSide = 8f / dpiScale;
        float gradientMinSide = 3f / dpiScale;

        // At most one rectangle per device pixel of the drawable is painted; since Rectangles is
        // in pre-order, any excess cut off is at the end of that order.
        int rectCount = Rectangles.Count;

        // Never draw more rectangles than there are pixels to draw on
        if (TreeMapDrawable != null)
        {
          long availablePixels = (long)(TreeMapDrawable.Size.Width * dpiScale)
                                 * (long)(TreeMapDrawable.Size.Height * dpiScale);

          if (availablePixels > 0 && availablePixels < rectCount)
            rectCount = (int)availablePixels;
        }

        for (int i = 0; i < rectCount; i++)
        {
          SliceRectangle<string> rect = Rectangles[i];
          RectangleF rectangle = new RectangleF(rect.X, rect.Y, rect.Width, rect.Height);

          // Cells with enough room get the 100 x 100 gradient bitmap stretched over them; smaller
          // ones get a flat fill of the same color.
          if (rect.EffectiveMinSide >= gradientMinSide)
          {
            g.DrawImage(GradientBitmaps[rect.Color], rectangle);
          }
          else
          {
            g.FillRectangle(SolidBrushes[rect.Color], rectangle);
          }
        }

        // Draw the invalid, hidden and locked overlays on top of all rectangles
        for (int i = 0; i < rectCount; i++)
        {
          SliceRectangle<string> rect = Rectangles[i];
          RectangleF rectangle = new RectangleF(rect.X, rect.Y, rect.Width, rect.Height);

          // Invalid hatching applies to every rectangle, while hidden and locked hatching skip
          // synthetic layers.
          if (!rect.IsValid && InvalidHatchBrush != null)
          {
            g.FillRectangle(InvalidHatchBrush, rectangle);
          }

          if (rect.IsHidden && !rect.IsSyntheticLayer && HiddenHatchBrush != null)
            g.FillRectangle(HiddenHatchBrush, rectangle);

          if (rect.IsLocked && !rect.IsSyntheticLayer && LockedHatchBrush != null)
            g.FillRectangle(LockedHatchBrush, rectangle);
        }

        // One-pixel black outlines only on rectangles whose effective minimum side reaches
        // borderMinSide, so tiny cells stay solid color.
        for (int i = 0; i < rectCount; i++)
        {
          SliceRectangle<string> rect = Rectangles[i];

          if (rect.EffectiveMinSide >= borderMinSide)
            g.DrawRectangle(p, new RectangleF(rect.X, rect.Y, rect.Width, rect.Height));
        }

        // Draw thicker borders for the top levels and for synthetic layers, with one cached pen per width
        int topDepth = Elements is { Count: > 0 } ? Elements[0].Depth : 0;
        // When the current level contains synthetic layers, they are the first content level
        // themselves; otherwise that level is one below the top elements.
        int firstContentDepth = Elements?.Any(e => e.IsSyntheticLayer) == true ? topDepth : topDepth + 1;

        // Pens are cached per width for this paint only and disposed in the finally block, even if
        // drawing throws.
        Dictionary<int, Pen> borderPens = new Dictionary<int, Pen>();
        try
        {
          for (int i = 0; i < rectCount; i++)
          {
            SliceRectangle<string> rect = Rectangles[i];
            if (rect.EffectiveMinSide < borderMinSide) continue;

            // Width shrinks with depth: depth 0 gives 2 pixels, depth 1 gives 1 pixel (skipped
            // below, since the thin pass drew it), and deeper levels give 0 or less. At the file
            // root, layer nodes sit at depth 1 under the object table, so firstContentDepth is 1
            // and the next lines raise them to 2 pixels.
            int borderWidth = 2 - rect.Depth;
            if (rect.IsSyntheticLayer && rect.Depth == firstContentDepth && borderWidth < 2)
              borderWidth = 2;

            // One-pixel outlines were already drawn in the previous pass.
            if (borderWidth <= 1) continue;
            // A pen wider than the rectangle would paint over its neighbours.
            if (rect.Width < borderWidth || rect.Height < borderWidth) continue;

            if (!borderPens.TryGetValue(borderWidth, out Pen borderPen))
            {
              borderPen = new Pen(Colors.Black, borderWidth);
              borderPens[borderWidth] = borderPen;
            }

            g.DrawRectangle(borderPen, new RectangleF(rect.X, rect.Y, rect.Width, rect.Height));
          }
        }
        finally
        {
          foreach (Pen cachedPen in borderPens.Values)
            cachedPen.Dispose();
        }

        // Draw the outer border (2px thick) around the entire treemap
        if (TreeMapDrawable != null)
        {
          using (SolidBrush blackBrush = new SolidBrush(Colors.Black))
          {
            // The frame is filled as four 2-pixel strips along the drawable's edges, covering any
            // rectangle edges lying there.
            const float size = 2;
            float controlWidth = TreeMapDrawable.Size.Width;
            float controlHeight = TreeMapDrawable.Size.Height;

            // Top edge
            g.FillRectangle(blackBrush, new RectangleF(0, 0, controlWidth, size));

            // Bottom edge
            g.FillRectangle(blackBrush, new RectangleF(0, controlHeight - size, controlWidth, size));

            // Left edge
            g.FillRectangle(blackBrush, new RectangleF(0, 0, size, controlHeight));

            // Right edge
            g.FillRectangle(blackBrush, new RectangleF(controlWidth - size, 0, size, controlHeight));
          }
        }

        // A selection narrower or lower than 12 pixels (3 x the 4-pixel border) is filled solid
        // yellow because an outline would leave little or no inside.
        if (SelectionRectangle.IsEmpty == false)
        {
          // Too small to hold a nicely-bordered outline: fill the whole rectangle with the selection color
          if (
            SelectionRectangle.Width < SelectionRectangleBorderThickness * 3 ||
            SelectionRectangle.Height < SelectionRectangleBorderThickness * 3)
          {
            using (SolidBrush solidBrush = new SolidBrush(Colors.Yellow))
            {
              g.FillRectangle(solidBrush, SelectionRectangle);
            }
          }
          else
          {
            // The outline is inset by half the pen width because the stroke is centered on the
            // path; a 100 x 50 selection at (10, 10) is drawn as (12, 12, 96, 46), keeping the
            // whole stroke inside.
            int halfBorder = SelectionRectangleBorderThickness / 2;
            Rectangle insetBorder = new Rectangle(
              SelectionRectangle.X + halfBorder,
              SelectionRectangle.Y + halfBorder,
              SelectionRectangle.Width - SelectionRectangleBorderThickness,
              SelectionRectangle.Height - SelectionRectangleBorderThickness);

            using (Pen penYellow = new Pen(Colors.Yellow, SelectionRectangleBorderThickness))
              g.DrawRectangle(penYellow, insetBorder);
          }
        }
      }
    }

    // Red forward stripes for invalid items
    internal static Bitmap CreateInvalidHatchPattern()
    {
      // Red diagonal lines at 70 percent opacity on a 12-pixel tile, 4 pixels apart.
      return CreateDiagonalHatchPattern(
        MinClickableSize,
        4,
        new Color(OpenColor.Red9, 0.7f),
        backslash: false);
    }

    // Grey dots: "hidden from view", kept deliberately distinct from invalid red stripes
    internal static Bitmap CreateHiddenHatchPattern()
    {
      // Same tile size as the stripe patterns so the three overlays tile on the same grid.
      return CreateDotPattern(MinClickableSize, 4, dotRadius: 0.75f);
    }

    // Indigo backslash stripes for locked items, distinct from the invalid forward stripes when both are set
    internal static Bitmap CreateLockedHatchPattern()
    {
      // The same tile and spacing as the invalid stripes but in the opposite direction, so both
      // can overlay one rectangle and form a cross-hatch.
      return CreateDiagonalHatchPattern(
        MinClickableSize,
        4,
        new Color(OpenColor.Indigo9, 0.7f),
        backslash: true);
    }

    // Diagonal parallel-line tiles (forward / or backslash \) without anti-aliasing
    private static Bitmap CreateDiagonalHatchPattern(int tileSize, int stripeSpacing, Color color, bool backslash)
    {
      // A 32-bit RGBA bitmap keeps the unpainted parts of the tile transparent, so the color
      // underneath shows between the lines.
      Bitmap bitmap = new Bitmap(new Size(tileSize, tileSize), PixelFormat.Format32bppRgba);
      using (Graphics graphics = new Graphics(bitmap))
      {
        // Anti-aliasing is off here, so each line is drawn without partly transparent edge pixels.
        graphics.AntiAlias = false;

        using (Pen pen = new Pen(color, 1f))
        {
          // Offsets run from -tileSize to 2 x tileSize so lines that only cross a corner are drawn
          // too; with 12 and 4 that is -12, -8, ..., 24, ten lines. Since 12 is a multiple of 4,
          // lines meet at the tile edges when the tile repeats.
          for (int offset = -tileSize; offset <= tileSize * 2; offset += stripeSpacing)
          {
            if (backslash)
            {
              graphics.DrawLine(pen, offset, 0, offset + tileSize, tileSize);
            }
            else
            {
              graphics.DrawLine(pen, offset, tileSize, offset + tileSize, 0);
            }
          }
        }
      }

      return bitmap;
    }

    // Spaced filled dots on a transparent tile for Hidden
    private static Bitmap CreateDotPattern(int tileSize, int dotSpacing, float dotRadius)
    {
      // A transparent tile keeps the underlying fill visible between the dots.
      Bitmap bitmap = new Bitmap(new Size(tileSize, tileSize), PixelFormat.Format32bppRgba);
      using (Graphics graphics = new Graphics(bitmap))
      {
        graphics.AntiAlias = true;

        using (SolidBrush brush = new SolidBrush(new Color(OpenColor.Gray8, 0.65f)))
        {
          // Starting at half the spacing centers the grid: with a 12-pixel tile and spacing 4 the
          // dots sit at 2, 6 and 10 on each axis, nine per tile, and stay the same distance apart
          // across tile edges.
          for (int y = dotSpacing / 2; y < tileSize; y += dotSpacing)
          {
            for (int x = dotSpacing / 2; x < tileSize; x += dotSpacing)
            {
              graphics.FillEllipse(brush, x - dotRadius, y - dotRadius, dotRadius * 2f, dotRadius * 2f);
            }
          }
        }
      }

      return bitmap;
    }

    /// <summary>
    /// Builds a 100 x 100 bitmap shading from the given color at the top-left toward white; Draw
    /// stretches it over each large cell.
    /// </summary>
    internal static Bitmap GetGradientBitMapWithColor(Color color)
    {
      SizeF rectSize = new SizeF(100, 100);

      Size imageSize = new Size((int)rectSize.Width, (int)rectSize.Height);

      RectangleF rectangle = new RectangleF(rectSize);

      Bitmap bitmap = new Bitmap(imageSize, PixelFormat.Format32bppRgba);
      using (Graphics graphics = new Graphics(bitmap))
      {
        PointF startPoint = new PointF(0, 0);
        // The gradient ends beyond the bitmap at (120, 130), so the bottom-right corner lies at
        // about 25,000 / 31,300 = 0.8 of the way and never reaches pure white.
        PointF endPoint = new PointF(rectSize.Width * 1.2f, rectSize.Height * 1.3f);

        using (LinearGradientBrush brush = new LinearGradientBrush(color, Colors.White, startPoint, endPoint))
          graphics.FillRectangle(brush, rectangle);
      }

      return bitmap;
    }

    /// <summary>
    /// Lays out the slice tree in a width x height area starting at (0, 0) and returns the
    /// flattened pre-order list. Afterwards any rectangle running past the area is clipped to it,
    /// for example x 900 with width 30 in a 924-wide area becomes width 24.
    /// </summary>
    public IEnumerable<SliceRectangle<T>> GetRectangles<T>(Slice<T> slice, int width, int height)
    {
      SliceRectangle<T> rect = new SliceRectangle<T>
      {
        Slice = slice,
        Width = width,
        Height = height,
        EffectiveMinSide = Math.Min(width, height)
      };

      // The top area's split direction comes from its shape; each nested cell picks its own the
      // same way.
      bool isHorizontalSplit = width >= height;

      List<SliceRectangle<T>> list = GetRectangles(rect, isHorizontalSplit);

      foreach (SliceRectangle<T> sliceRectangle in list)
      {
        // Rounding nested widths and heights can overshoot the outer bounds by a pixel or more;
        // clipping keeps every rectangle inside the drawable.
        if (sliceRectangle.X + sliceRectangle.Width > rect.Width)
        {
          sliceRectangle.Width = rect.Width - sliceRectangle.X;
        }

        if (sliceRectangle.Y + sliceRectangle.Height > rect.Height)
        {
          sliceRectangle.Height = rect.Height - sliceRectangle.Y;
        }
      }

      return list;
    }

    /// <summary>
    /// Recursively cuts the cell of a slice among its sub-slices along one axis, each getting a
    /// share proportional to its Size. Only slices holding exactly one element produce a rectangle;
    /// slices holding several are just containers for the split.
    /// </summary>
    private List<SliceRectangle<T>> GetRectangles<T>(SliceRectangle<T> sliceRectangle, bool isHorizontalSplit)
    {
      List<SliceRectangle<T>> list = new List<SliceRectangle<T>>();

      // Leaf case: a slice with no sub-slices becomes a rectangle if it holds exactly one element,
      // and yields nothing otherwise.
      if (
        sliceRectangle.Slice == null ||
        sliceRectangle.Slice.SubSlices == null ||
        !sliceRectangle.Slice.SubSlices.Any())
      {
        if(sliceRectangle.Slice != null && sliceRectangle.Slice.Elements.Count() == 1)
        {
          Element<T> element = sliceRectangle.Slice.Elements.First();
          sliceRectangle.Id = element.Id;
          sliceRectangle.Depth = element.Depth;
          sliceRectangle.IsSyntheticLayer = element.IsSyntheticLayer;
          sliceRectangle.IsValid = element.IsValid;
          sliceRectangle.IsHidden = element.IsHidden;
          sliceRectangle.IsLocked = element.IsLocked;
          sliceRectangle.Color = GetColorForElement(element);
          list.Add(sliceRectangle);
        }
        return list;
      }

      // A single element that has children gets its own rectangle before the children's
      // rectangles, which is what puts each parent before its children in the list.
      if (sliceRectangle.Slice.Elements.Count() == 1)
      {
        Element<T> element = sliceRectangle.Slice.Elements.First();
        sliceRectangle.Id = element.Id;
        sliceRectangle.Depth = element.Depth;
        sliceRectangle.IsSyntheticLayer = element.IsSyntheticLayer;
        sliceRectangle.IsValid = element.IsValid;
        sliceRectangle.IsHidden = element.IsHidden;
        sliceRectangle.IsLocked = element.IsLocked;
        sliceRectangle.Color = GetColorForElement(element);
        list.Add(sliceRectangle);
      }

      // Materialize the sub-slices once
      IList<Slice<T>> sliceList = sliceRectangle.Slice.SubSlices as IList<Slice<T>>
        ?? sliceRectangle.Slice.SubSlices.ToList();
      List<SliceRectangle<T>> rectangles = new List<SliceRectangle<T>>(sliceList.Count);

      // The last slice takes the rounding remainder only when the slices fill the whole cell.
      bool sizesSumToOne = sliceList.Sum(s => s.Size) >= 0.999;

      // offset is the running position along the split axis; each cell starts where the previous
      // one ended.
      int offset = 0;
      for (int index = 0; index < sliceList.Count; index++)
        {
          Slice<T> next = sliceList[index];

          SliceRectangle<T> sliceRectangle2 = new SliceRectangle<T>
          {
            Slice = next
          };

          int dimension;
          // Sizes 0.6 and 0.4 on a width of 924 give round(554.4) = 554, and the last cell takes
          // 924 - 554 = 370, so no pixel is lost. When the sizes add up to less than 0.999, as
          // when children hold fewer bytes than their parent, the last cell is rounded too and the
          // uncovered rest shows the parent.
          bool isLastSlice = index == sliceList.Count - 1;

          if (isHorizontalSplit)
          {
            dimension = isLastSlice && sizesSumToOne
              ? sliceRectangle.Width - offset
              : (int)Math.Round(sliceRectangle.Width * next.Size);

            sliceRectangle2.X = sliceRectangle.X + offset;
            sliceRectangle2.Y = sliceRectangle.Y;
            sliceRectangle2.Width = dimension;
            sliceRectangle2.Height = sliceRectangle.Height;
          }
          else
          {
            dimension = isLastSlice && sizesSumToOne
              ? sliceRectangle.Height - offset
              : (int)Math.Round(sliceRectangle.Height * next.Size);

            sliceRectangle2.X = sliceRectangle.X;
            sliceRectangle2.Y = sliceRectangle.Y + offset;
            sliceRectangle2.Width = sliceRectangle.Width;
            sliceRectangle2.Height = dimension;
          }

          // The offset advances by the rounded size, so rounding errors do not accumulate between
          // cells.
          offset += dimension;

          rectangles.Add(sliceRectangle2);
        }

      // The smallest and largest short side among the cells of this split decide whether they are
      // judged together or one by one.
      int minSibling = int.MaxValue;
      int maxSibling = 0;
      foreach (SliceRectangle<T> sibling in rectangles)
      {
        int siblingMinSide = Math.Min(sibling.Width, sibling.Height);
        if (siblingMinSide < minSibling) minSibling = siblingMinSide;
        if (siblingMinSide > maxSibling) maxSibling = siblingMinSide;
      }

      // True when the largest short side is more than twice the smallest, e.g. 2 and 40; with 10
      // and 15 it is false.
      bool siblingsHaveMeaningfulContrast = minSibling > 0 && maxSibling > 2 * minSibling;

      foreach (SliceRectangle<T> rectanglesInSplit in rectangles)
        {
          // Without enough contrast, every sibling takes the smallest short side, so siblings of
          // similar size all switch together between gradient and flat fill and between bordered
          // and unbordered.
          rectanglesInSplit.EffectiveMinSide = siblingsHaveMeaningfulContrast
            ? Math.Min(rectanglesInSplit.Width, rectanglesInSplit.Height)
            : minSibling;

          // The direction of each nested split is taken from the cell's own shape, so cells are
          // always cut across their longer side.
          bool isChildHorizontalSplit = rectanglesInSplit.Width >= rectanglesInSplit.Height;
          List<SliceRectangle<T>> childRectangles = GetRectangles(rectanglesInSplit, isChildHorizontalSplit);

          list.AddRange(childRectangles);
        }

      return list;
    }

    /// <summary>
    /// Builds a binary slice tree for a list of elements sorted by size. An empty list gives null.
    /// One element gives a slice for it whose only sub-slice holds its children, sized by their
    /// bytes relative to the element. Several elements are cut into a leading group and the rest,
    /// recursively. Sizes 50, 30, 15, 5 with 0.35 give [50] and [30, 15, 5] at 0.5 each, then [30]
    /// at 0.6 and [15, 5] at 0.4, then [15] at 0.75 and [5] at 0.25.
    /// </summary>
    public Slice<T> GetSlice<T>(IEnumerable<Element<T>> elements, double totalSize, double sliceWidth, bool isHorizontalSplit)
    {
      // Callers drop a null slice, so an empty level adds no rectangle.
      if (!elements.Any())
        return null;

      if (elements.Count() == 1)
      {
        Element<T> onlyElement = elements.First();
        List<Slice<T>> childSlices = null;

        if (onlyElement.SubElements != null && onlyElement.SubElements.Count > 0)
        {
          double subTotalBytes = onlyElement.SubElements.Sum(e => e.SizeInBytes);
          // Children are sized against the parent's bytes and capped at 1: children of 600 bytes
          // in a 1000-byte parent fill 0.6 of its cell, while children larger than their parent
          // fill it entirely. A parent of 0 bytes also gives 1.
          double subTotalSize = onlyElement.SizeInBytes > 0
            ? Math.Min(1.0, subTotalBytes / onlyElement.SizeInBytes)
            : 1.0;

          childSlices = new List<Slice<T>>();
          // The split direction is flipped for each level down; GetRectangles still picks its own
          // direction from each cell's shape.
          Slice<T> childSlice = GetSlice(onlyElement.SubElements, subTotalSize, sliceWidth, !isHorizontalSplit);
          if (childSlice != null)
          {
            childSlices.Add(childSlice);
          }
        }

        return new Slice<T>
        {
          Elements = elements,
          Size = totalSize,
          SubSlices = childSlices
        };
      }

      // Splits the list where the running byte share first passes sliceWidth; the leading group is
      // laid out with its share, and the rest with what remains of 1.
      SliceResult<T> elementsForSlice = GetElementsForSlice(elements, sliceWidth);
      List<Slice<T>> list = new List<Slice<T>>();


      Slice<T> slice = GetSlice(elementsForSlice.Elements, elementsForSlice.ElementsSize, sliceWidth, isHorizontalSplit);
      Slice<T> slice2 = null;
      // Sizes are relative to the current cell, so the two groups always share 1 between them.
      double sizeRange = 1 - elementsForSlice.ElementsSize;

      // When the leading group already accounts for the whole share, remaining items (which then
      // hold 0 bytes) get no slice and no area.
      if (elementsForSlice.RemainingElements.Any() && sizeRange > 0)
      {
        slice2 = GetSlice(elementsForSlice.RemainingElements, sizeRange, sliceWidth, !isHorizontalSplit);
      }

      if (slice != null)
      {
        list.Add(slice);
      }

      if (slice2 != null)
      {
        list.Add(slice2);
      }

      // The returned slice keeps all its elements; since it holds more than one, GetRectangles
      // makes no rectangle for it and only lays out its sub-slices.
      return new Slice<T>
      {
        Elements = elements,
        Size = totalSize,
        SubSlices = list
      };
    }

    /// <summary>
    /// Walks the elements in order, adding each to the leading group until the running share passes
    /// sliceWidth; everything after that goes to the rest. The check comes before adding, so the
    /// group always holds at least one element and includes the one that crossed the limit. For
    /// five items of 20 with 0.35: 0.2, then 0.4, so two items form the group with size 0.4.
    /// </summary>
    private SliceResult<T> GetElementsForSlice<T>(IEnumerable<Element<T>> elements, double sliceWidth)
    {
      List<Element<T>> list = new List<Element<T>>();
      List<Element<T>> list2 = new List<Element<T>>();
      double num = 0.0;
      // When every item has 0 bytes, totalSize is 0, so each item counts as an equal share.
      double totalSize = elements.Sum((Element<T> x) => x.SizeInBytes);

      foreach (Element<T> item in elements)
      {
        // Once over the limit every later item goes to the rest, even small ones.
        if (num > sliceWidth)
        {
          list2.Add(item);
          continue;
        }

        list.Add(item);
        // Each item adds its share of the list's total; with all sizes 0, each adds 1 / count
        // instead.
        num += totalSize > 0 ? item.SizeInBytes / totalSize : 1.0 / elements.Count();
      }

      return new SliceResult<T>
      {
        Elements = list,
        ElementsSize = num,
        RemainingElements = list2
      };
    }

    /// <summary>
    /// Precedence: user data first, then material and environment render content, then the geometry
    /// object type, and last the model component type. A user-data mesh is therefore grape
    /// user-data color and not the mesh color.
    /// </summary>
    public static Color GetColorForElement<T>(Element<T> element)
    {
      if (element.IsUserData)
        return UserDataColor;

      if (element.RenderContentKind == RenderContentKind.Material)
        return GetColorForModelComponentType(ModelComponentType.Material);

      if (element.RenderContentKind == RenderContentKind.Environment)
        return OpenColor.Orange7;

      if (element.ObjectType != ObjectType.None)
      {
        return GetColorForObjectType(element.ObjectType);
      }

      return GetColorForModelComponentType(element.ModelComponentType);
    }

    /// <summary>
    /// Maps geometry types to palette colors, several types sharing one; values without a case,
    /// including combined flag values, get Gray3.
    /// </summary>
    public static Color GetColorForObjectType(ObjectType objectType)
    {
      switch (objectType)
      {
        case ObjectType.None:
          return OpenColor.Gray4;

        case ObjectType.Annotation:
          return OpenColor.Gray5;

        case ObjectType.Brep:
          return OpenColor.Indigo4;

        case ObjectType.BrepLoop:
          return OpenColor.Indigo9;

        case ObjectType.BrepVertex:
          return OpenColor.Indigo9;

        case ObjectType.Cage:
          return OpenColor.Yellow4;

        case ObjectType.ClipPlane:
          return OpenColor.Gray6;

        case ObjectType.Curve:
          return OpenColor.Gray4;

        case ObjectType.Detail:
          return OpenColor.Gray4;

        case ObjectType.Extrusion:
          return OpenColor.Blue6;

        case ObjectType.Hatch:
          return OpenColor.Gray2;

        case ObjectType.InstanceDefinition:
          return OpenColor.Gray4;

        case ObjectType.InstanceReference:
          return OpenColor.Gray3;

        case ObjectType.Light:
          return OpenColor.Orange5;

        case ObjectType.Mesh:
          return OpenColor.Grape4;

        case ObjectType.MeshEdge:
          return OpenColor.Grape7;

        case ObjectType.MeshFace:
          return OpenColor.Grape6;

        case ObjectType.MeshVertex:
          return OpenColor.Grape2;

        case ObjectType.MorphControl:
          return OpenColor.Yellow5;

        case ObjectType.Phantom:
          return OpenColor.Yellow4;

        case ObjectType.Point:
          return OpenColor.Gray1;

        case ObjectType.PointSet:
          return OpenColor.Gray0;

        case ObjectType.SubD:
          return OpenColor.Cyan3;

        case ObjectType.Surface:
          return OpenColor.Blue4;

        case ObjectType.TextDot:
          return OpenColor.Gray7;

        default:
          return OpenColor.Gray3;
      }
    }

    /// <summary>
    /// Maps model component types to palette colors; values without a case get Gray3, like Unset
    /// and ObsoleteValue.
    /// </summary>
    public static Color GetColorForModelComponentType(ModelComponentType componentType)
    {
      switch (componentType)
      {
        case ModelComponentType.Image:
          return OpenColor.Gray4;

        case ModelComponentType.TextureMapping:
          return OpenColor.Gray8;

        case ModelComponentType.Material:
          return OpenColor.Indigo4;

        case ModelComponentType.LinePattern:
          return OpenColor.Indigo9;

        case ModelComponentType.Layer:
          return OpenColor.Red7;

        case ModelComponentType.Group:
          return OpenColor.Yellow4;

        case ModelComponentType.TextStyle:
          return OpenColor.Gray6;

        case ModelComponentType.DimStyle:
          return OpenColor.Gray4;

        case ModelComponentType.HatchPattern:
          return OpenColor.Gray4;

        case ModelComponentType.InstanceDefinition:
          return OpenColor.Blue6;

        case ModelComponentType.RenderLight:
          return OpenColor.Orange5;

        case ModelComponentType.ModelGeometry:
          return OpenColor.Gray4;

        case ModelComponentType.HistoryRecord:
          return OpenColor.Orange5;

        case ModelComponentType.RenderContent:
          return OpenColor.Grape4;

        case ModelComponentType.EmbeddedFile:
          return OpenColor.Cyan5;

        case ModelComponentType.SectionStyle:
          return OpenColor.Grape7;

        case (ModelComponentType)18:
          return OpenColor.Red9;

        case ModelComponentType.Unset:
          return OpenColor.Gray3;

        case ModelComponentType.ObsoleteValue:
          return OpenColor.Gray3;

        case ModelComponentType.Mixed:
          return OpenColor.Indigo1;

        default:
          return OpenColor.Gray3;
      }
    }

    /// <summary>
    /// Writes the event kind, position, buttons, modifiers and wheel delta through Eto's Log.
    /// </summary>
    private void LogMouseEvent(object sender, string type, MouseEventArgs e)
    {
      Log.Write(sender, "{0}, Location: {1}, Buttons: {2}, Modifiers: {3}, Delta: {4}",
        type, e.Location, e.Buttons, e.Modifiers, e.Delta);
    }

    /// <summary>
    /// Attaches logging to each mouse event of the control; the MouseDown handler also performs
    /// left-click selection.
    /// </summary>
    protected void LogEvents(Control control)
    {
      control.MouseDoubleClick += (sender, e) =>
      {
        LogMouseEvent(control, "MouseDoubleClick", e);
      };

      control.MouseWheel += (sender, e) =>
      {
        LogMouseEvent(control, "MouseWheel", e);
      };

      control.MouseMove += (sender, e) =>
      {
        LogMouseEvent(control, "MouseMove", e);
      };

      control.MouseUp += (sender, e) =>
      {
        LogMouseEvent(control, "MouseUp", e);
      };

      control.MouseDown += (sender, e) =>
      {
        LogMouseEvent(control, "MouseDown", e);

        // Any button other than Alternate selects by position; right clicks are handled by the
        // MouseDown handler added in Treemap.
        if (e.Buttons != MouseButtons.Alternate)
        {
          SelectRectangleInTree(e.Location);
        }
      };

      control.MouseEnter += (sender, e) =>
      {
        LogMouseEvent(control, "MouseEnter", e);
      };

      control.MouseLeave += (sender, e) =>
      {
        LogMouseEvent(control, "MouseLeave", e);
      };
    }

    /// <summary>
    /// Selects by click with drill-down. The first click picks the outermost rectangle under the
    /// pointer. Clicking the selected rectangle again moves one level in, a click elsewhere on the
    /// selection path picks the innermost rectangle, and a click outside the path starts over. With
    /// table A, layer B and object C nested under the pointer, three clicks select A, B and C; a
    /// fourth click changes nothing.
    /// </summary>
    public void SelectRectangleInTree(PointF location)
    {
      if (Rectangles == null) return;

      // Find all rectangles containing the location, smallest area first
      List<SliceRectangle<string>> containingRects = Rectangles
        .Where(r => new Rectangle(r.X, r.Y, r.Width, r.Height).Contains((Point)location))
        .OrderBy(r => (long)r.Width * r.Height)  // Smaller area = more specific
        .ThenByDescending(r => r.Depth)           // Deepest first for same-size rects
        .ToList();

      // A click on a gap clears the highlight and the drill path, and the view model is not
      // notified.
      if (containingRects.Count == 0)
      {
        SelectionRectangle = Rectangle.Empty;
        SelectedRectangleId = null;
        SelectionPath.Clear();
        TreeMapDrawable.Invalidate();
        return;
      }

      // A non-empty path means an earlier click is being refined rather than a new selection
      // started.
      bool isInTreeMode = SelectionPath.Count > 0;

      bool clickInSelected = false;

      // The selected id may belong to a rectangle that is no longer in the layout; then the click
      // does not count as inside the selection.
      SliceRectangle<string> currentSelected = Rectangles.FirstOrDefault(r =>
        r.Id == SelectedRectangleId);

      if (currentSelected != null)
      {
        Rectangle currentSelectedRect = new Rectangle(currentSelected.X, currentSelected.Y, currentSelected.Width, currentSelected.Height);
        if (currentSelectedRect.Contains((Point)location))
        {
          clickInSelected = true;
        }
      }

      // Checks whether the click falls inside any rectangle picked so far along the drill path.
      bool pathContainsClickPoint = false;

      if (SelectionPath.Count > 0)
      {
        foreach (Guid pathId in SelectionPath)
        {
          SliceRectangle<string> pathRect = Rectangles.FirstOrDefault(r => r.Id == pathId);
          if (pathRect != null)
          {
            Rectangle pathScreenRect = new Rectangle(pathRect.X, pathRect.Y, pathRect.Width, pathRect.Height);
            if (pathScreenRect.Contains((Point)location))
            {
              pathContainsClickPoint = true;
              break;
            }
          }
        }
      }

      // containingRects is sorted by ascending area, so Last is the outermost rectangle and First
      // the innermost.
      if (!isInTreeMode)
      {
        // Start with the outermost rectangle containing the click
        SliceRectangle<string> leaf = containingRects.Last();
        SelectionRectangle = SelectionBoundsFor(leaf);
        SelectedRectangleId = leaf.Id;
        SelectionPath = new List<Guid> { leaf.Id };
      }
      else
      {
        // Clicking the selected rectangle again drills one level down, clicking elsewhere within the
        // selection path picks the innermost rectangle, and clicking outside of it starts over.
        if (clickInSelected)
        {
          // Same rectangle as before: drill to the next smaller rectangle under the pointer
          int selectedIndex = containingRects.FindIndex(r => r.Id == SelectedRectangleId);
          // The entry before the selected one is the next smaller rectangle under the pointer; at
          // index 0 the innermost is already selected and nothing changes.
          if (selectedIndex > 0 && selectedIndex < containingRects.Count)
          {
            SliceRectangle<string> childRect = containingRects[selectedIndex - 1];
            SelectionRectangle = SelectionBoundsFor(childRect);
            SelectedRectangleId = childRect.Id;
            SelectionPath.Add(childRect.Id);
          }
        }
        else if (pathContainsClickPoint)
        {
          // Click within the selection path: replace the current selection with the innermost rectangle
          try
          {
            if (SelectionPath != null && SelectionPath.Count > 0)
            {
              // The current pick is removed from the path and replaced by the innermost rectangle,
              // so the path keeps one entry per pick.
              SelectionPath.Remove(SelectedRectangleId.Value);

              SliceRectangle<string> innermostRect = containingRects.First();
              SelectionRectangle = SelectionBoundsFor(innermostRect);
              SelectedRectangleId = innermostRect.Id;
              SelectionPath.Add(innermostRect.Id);
            }
          }
          catch (Exception exception)
          {
            Rhino.RhinoApp.WriteLine(exception.ToString());
          }
        }
        else
        {
          // Click outside the selection path: start over with the outermost rectangle
          SliceRectangle<string> selectRect = containingRects.Last();
          SelectionRectangle = SelectionBoundsFor(selectRect);
          SelectedRectangleId = selectRect.Id;
          SelectionPath = new List<Guid> { selectRect.Id };
        }
      }

      // Notify the panel that something has been selected
      if (SelectedRectangleId != null)
      {
        // Passing this as source makes OnSelectedEntryChanged ignore the echo of this selection.
        ViewModel?.SetSelectedEntry(SelectedRectangleId, this);
      }

      TreeMapDrawable.Invalidate();
    }

    /// <summary>
    /// Highlights the rectangle with the given id. When that item was grouped into a visible
    /// smaller-items rectangle, the group is highlighted instead; otherwise the highlight is
    /// cleared. SelectionPath is left unchanged and the view model is not notified.
    /// </summary>
    public void SelectRectangleInTree(Guid guid)
    {
      // Clearing first means a lookup that finds nothing leaves no stale highlight; it also
      // dereferences TreeMapDrawable, which must already exist.
      ClearSelectedRectangle();

      if (Rectangles == null) return;

      // Ids are compared instead of positions, so the lookup works against whatever layout is
      // current.
      SliceRectangle<string> selectRect = Rectangles.FirstOrDefault(r => r.Id == guid);

      if (selectRect != null)
      {
        SelectionRectangle = SelectionBoundsFor(selectRect);
        SelectedRectangleId = guid;
      }
      else
      {
        // guid might be inside a smaller items group
        if (ViewModel?.SmallerItemsChildIds != null)
        {
          // Each view model group maps a group id to its member ids; the first group containing
          // the id decides, even if its rectangle is not in the layout.
          foreach (var kvp in ViewModel.SmallerItemsChildIds)
          {
            if (kvp.Value.Contains(guid))
            {
              SliceRectangle<string> siRect = Rectangles.FirstOrDefault(r => r.Id == kvp.Key);
              if (siRect != null)
              {
                SelectionRectangle = SelectionBoundsFor(siRect);
                SelectedRectangleId = siRect.Id;
              }
              TreeMapDrawable.Invalidate();
              return;
            }
          }
        }

        // Element not visible in the current rectangles: clear the selection
        SelectionRectangle = Rectangle.Empty;
        SelectedRectangleId = null;
      }

      TreeMapDrawable.Invalidate();
    }

    /// <summary>
    /// Drops the highlight and repaints; TreeMapDrawable must exist because it is invalidated
    /// without a null check.
    /// </summary>
    public void ClearSelectedRectangle()
    {
      SelectionRectangle = Rectangle.Empty;
      SelectedRectangleId = null;
      TreeMapDrawable.Invalidate();
    }
    /// <summary>
    /// Follows selections made elsewhere: clears on null, highlights when the item or its
    /// smaller-items group is visible, and otherwise navigates the treemap until the item is
    /// reachable.
    /// </summary>
    private void OnSelectedEntryChanged(Guid? id, object source)
    {
      // Selections this view reported itself are skipped, so the view does not re-select and
      // repaint on its own notification.
      if (source == this) return;  // Ignore our own changes

      // A selection made elsewhere drops any shown tooltip
      CancelHover();

      // A null id means the selection was cleared elsewhere, and the highlight follows.
      if (id == null)
      {
        ClearSelectedRectangle();
        return;
      }

      if (Rectangles != null)
      {
        // Check if the element is currently visible in the treemap
        SliceRectangle<string> selectRect = Rectangles.FirstOrDefault(r => r.Id == id);
        if (selectRect != null)
        {
          // Element is visible, just select it
          SelectRectangleInTree(id.Value);
          return;
        }

        // guid might be inside a visible smaller items group
        if (ViewModel?.SmallerItemsChildIds != null)
        {
          foreach (var kvp in ViewModel.SmallerItemsChildIds)
          {
            // Only groups whose rectangle is in the current layout count; otherwise the element
            // needs navigation.
            if (kvp.Value.Contains(id.Value) && Rectangles.Any(r => r.Id == kvp.Key))
            {
              SelectRectangleInTree(id.Value);
              return;
            }
          }
        }
      }

      // Element is not visible, navigate to show it
      NavigateToShowElement(id.Value);
    }

    /// <summary>
    /// Resizes the treemap to the panel size minus the breadcrumb bar, relays it out for that size,
    /// keeps the selection on the same id and repaints. Does nothing before the drawable exists.
    /// </summary>
    public void UpdateSize(Size newSize)
    {
        if (TreeMapDrawable != null)
        {
          CancelHover();
          // The bar's height plus 6 pixels of spacing, or 30 when the bar is missing or has no
          // height.
          int breadcrumbHeight = m_breadcrumbBar is { Height: > 0 } ? m_breadcrumbBar.Height + 6 : 30;
          // The height never goes below 100; a 945 x 720 panel with a 30-pixel bar gives 945 x
          // 684.
          Size treeMapSize = new Size(newSize.Width, Math.Max(100, newSize.Height - breadcrumbHeight));
          TreeMapDrawable.Size = treeMapSize;
          DisplayTreeMap(TreeMapDrawable, treeMapSize);

          // Refresh selection rectangle after resize
          RefreshSelectionRectangle();
          TreeMapDrawable.Invalidate();
        }
    }

    /// <summary>
    /// Recomputes the highlight bounds after a relayout, which moves every rectangle but keeps the
    /// ids.
    /// </summary>
    private void RefreshSelectionRectangle()
    {
      if (SelectedRectangleId == null || Rectangles == null) return;

      // If the selected item now has no rectangle of its own, for example because it was grouped,
      // the selection is dropped.
      SliceRectangle<string> selectedRect = Rectangles.FirstOrDefault(r => r.Id == SelectedRectangleId.Value);
      if (selectedRect != null)
      {
        SelectionRectangle = SelectionBoundsFor(selectedRect);
      }
      else
      {
        SelectionRectangle = Rectangle.Empty;
        SelectedRectangleId = null;
      }
    }

    /// <summary>
    /// Selection bounds of a rectangle, at least one pixel wide and high so thin slivers still show the highlight.
    /// </summary>
    private static Rectangle SelectionBoundsFor(SliceRectangle<string> rect)
    {
      return new Rectangle(rect.X, rect.Y, Math.Max(1, rect.Width), Math.Max(1, rect.Height));
    }

    /// <summary>
    /// Builds the right-click menu for a rectangle. An "Expand" item is offered when the item has
    /// children, and reveal actions plus the shared file navigator menu when the audited file is
    /// the open document and the entry can be revealed or zoomed to. An empty menu is returned when
    /// neither applies, and callers check the item count before showing it.
    /// </summary>
    private ContextMenu BuildContextMenu(Guid selectedId)
    {
      bool hasChildren = false;
      bool isSmallerItemsRect = false;

      // A smaller-items group counts as expandable when the view model knows its members, whether
      // or not the group has children in the element tree.
      if (ViewModel != null && ViewModel.SmallerItemsIds.Contains(selectedId) && ViewModel.SmallerItemsChildIds.ContainsKey(selectedId))
      {
        hasChildren = true;
        isSmallerItemsRect = true;
      }
      else
      {
        // The search covers the current Elements and their descendants, not the full tree.
        Element<string> element = FindElementById(selectedId, Elements);
        if (element != null && element.SubElements is { Count: > 0 })
        {
          hasChildren = true;
        }
      }

      AuditEntry entry = ViewModel?.FindAuditEntryById(selectedId);

      // Revealing and zooming act on the active document, so they are offered only while that
      // document is the one audited.
      Rhino.RhinoDoc doc = Rhino.RhinoDoc.ActiveDoc;
      bool auditingDoc = ViewModel?.AuditThisDocument == true;

      bool canReveal = auditingDoc && AuditEntryReveal.CanReveal(entry, doc);
      bool canZoom = auditingDoc && AuditEntryReveal.CanZoom(entry, doc);
      bool revealable = canReveal || canZoom;

      // With neither expansion nor reveal possible, the returned menu has no items and is not
      // shown.
      if (!hasChildren && !revealable)
      {
        return new ContextMenu();
      }

      string expandText = null;

      if (hasChildren)
      {
        string nodeName;
        if (isSmallerItemsRect)
        {
          nodeName = Localization.LocalizeString("Smaller items", 1754);
        }
        else
        {
          AuditEntry node = entry;
          if (node == null && ViewModel != null)
            node = ViewModel.FindSyntheticLayerEntry(selectedId);

          nodeName = DisplayNameForEntry(node, selectedId);
        }

        expandText = string.Format(Localization.LocalizeString("Expand {0}", 2044), nodeName);
      }

      // Without reveal options, the menu holds only the Expand item.
      if (!revealable)
      {
        // Nothing to reveal: offer only Expand
        ContextMenu expandMenu = new ContextMenu();
        ButtonMenuItem expandOnlyItem = new ButtonMenuItem { Text = expandText };
        expandOnlyItem.Click += (s, ea) => ExpandIntoElement(selectedId);
        expandMenu.Items.Add(expandOnlyItem);
        return expandMenu;
      }

      // Shared live-reveal menu (same build as the file navigator grid), with "Expand {node}" hoisted above it.
      ContextMenu contextMenu = FileNavigatorTreeGridView.CreateContextMenu(ViewModel, () => entry);
      // The first item of the shared menu is enabled only when the entry can be zoomed to and is
      // not hidden.
      if (contextMenu.Items.Count > 0)
        contextMenu.Items[0].Enabled = canZoom && !entry.IsHidden;

      // Reveal actions go above the shared items and are set off from them by a separator.
      IList<RevealAction> actions = AuditEntryReveal.GetActions(entry, doc, ViewModel);
      if (actions.Count > 0)
      {
        contextMenu.Items.Insert(0, new SeparatorMenuItem());

        // Inserting at index 0 in reverse order leaves the actions in their original order at the
        // top.
        for (int ii = actions.Count - 1; ii >= 0; ii--)
        {
          // The variable is declared inside the loop body, so each Click handler captures its own
          // action.
          RevealAction action = actions[ii];
          ButtonMenuItem menuItem = new ButtonMenuItem { Text = action.Label, Enabled = action.Enabled };
          menuItem.Click += (s, ea) => action.Run();
          contextMenu.Items.Insert(0, menuItem);
        }
      }

      // Expand is inserted last at index 0, so it ends up as the first item, above a separator.
      if (hasChildren)
      {
        ButtonMenuItem expandMenuItem = new ButtonMenuItem { Text = expandText };
        expandMenuItem.Click += (s, ea) => ExpandIntoElement(selectedId);
        contextMenu.Items.Insert(0, new SeparatorMenuItem());
        contextMenu.Items.Insert(0, expandMenuItem);
      }

      return contextMenu;
    }

    /// <summary>
    /// Makes an element, or a smaller-items group, the new expand root. For a group it shows the
    /// group's members and records the parent element's path; for an ordinary element it shows its
    /// children and records any missing ancestors. It then pushes the new level, relays out, clears
    /// the selection, refreshes the breadcrumbs and notifies the view model.
    /// </summary>
    public void ExpandIntoElement(Guid id)
    {
      // Treemap is rebuilt -> any shown tooltip would point at dead rectangles
      CancelHover();

      List<Element<string>> subElements;
      string targetName;

      // Special case: clicking on "Smaller items" rectangle - expand into its children
      if (ViewModel != null && ViewModel.SmallerItemsIds.Contains(id) && ViewModel.SmallerItemsChildIds.TryGetValue(id, out List<Guid> childIds))
      {
        // Group members are matched by id against a source list: the top-level elements for the
        // root group, or the parent element's children for a nested group.
        HashSet<Guid> childIdSet = new HashSet<Guid>(childIds);

        List<Element<string>> sourceList;
        // The root group draws its members from the top-level list.
        if (id == FileAuditor.RootSmallerItemsId)
        {
          sourceList = m_allElements;
        }
        else
        {
          // We are expanding a nested Smaller items object.
          // Store the path to its parent element in the breadcrumb expand stack so a breadcrumb
          // can lead back to that parent element.
          Guid parentElementId = FileAuditor.GenerateSmallerItemsId(id);
          // The id returned by FileAuditor.GenerateSmallerItemsId for the group id is looked up in
          // the full tree as the group's parent element.
          Element<string> parentElement = FindElementById(parentElementId, m_allElements);
          sourceList = parentElement?.SubElements;

          if (parentElement != null)
          {
            // The path includes the parent itself, so the breadcrumbs lead from the root through
            // the parent to the group.
            List<Element<string>> pathToParent = FindPathToElement(parentElementId, m_allElements);
            if (pathToParent != null)
            {
              // Ids already on the stack are skipped so a level never appears twice in the
              // breadcrumbs.
              HashSet<Guid> existingIds = new HashSet<Guid>(m_expandStack.Select(z => z.ElementId));
              foreach (Element<string> pathElement in pathToParent)
              {
                if (!existingIds.Contains(pathElement.Id))
                {
                  AuditEntry pathEntry = ViewModel.FindAuditEntryById(pathElement.Id) ?? ViewModel.FindSyntheticLayerEntry(pathElement.Id);
                  m_expandStack.Add(new ExpandLevel
                  {
                    ElementId = pathElement.Id,
                    Name = DisplayNameForEntry(pathEntry, pathElement.Id)
                  });
                }
              }
            }
          }
        }

        // If the parent was not found there is nothing to show, and the view stays as it was.
        if (sourceList == null) return;

        // Only members present in the source list are shown; ids the tree does not contain are
        // ignored.
        subElements = sourceList
          .Where(e => childIdSet.Contains(e.Id))
          .ToList();

        // An empty selection of members leaves the view as it was.
        if (subElements.Count == 0) return;

        // All items of the parent are shown: drop the parent level and name this level after the parent.
        if (subElements.Count == sourceList.Count && id != FileAuditor.RootSmallerItemsId)
        {
          // When a nested group holds every child of its parent, showing the group is the same as
          // showing the parent, so the parent's level is removed and this level is named after the
          // parent instead of "Smaller items".
          Guid parentElementId = FileAuditor.GenerateSmallerItemsId(id);
          m_expandStack.RemoveAll(z => z.ElementId == parentElementId);

          AuditEntry parentEntry = ViewModel.FindAuditEntryById(parentElementId) ?? ViewModel.FindSyntheticLayerEntry(parentElementId);
          targetName = DisplayNameForEntry(parentEntry, parentElementId);
        }
        else
        {
          // Partial groups, and the root group, keep the "Smaller items" label.
          targetName = Localization.LocalizeString("Smaller items", 1754);
        }
      }
      else
      {
        // Normal element expansion
        Element<string> element = FindElementById(id, Elements);
        // The element must be found under the current root and have children; otherwise nothing
        // changes.
        if (element == null || element.SubElements == null || element.SubElements.Count == 0) return;

        subElements = element.SubElements;

        // Add the ancestors missing from the breadcrumb expand stack
        List<Element<string>> pathToElement = FindPathToElement(id, m_allElements);
        // The path ends with the element itself, which is pushed below as the target, so only the
        // entries before it are checked as ancestors.
        if (pathToElement != null && pathToElement.Count > 1)
        {
          HashSet<Guid> existingIds = new HashSet<Guid>(m_expandStack.Select(z => z.ElementId));
          for (int ii = 0; ii < pathToElement.Count - 1; ii++)
          {
            Element<string> ancestor = pathToElement[ii];
            if (!existingIds.Contains(ancestor.Id))
            {
              // Prefer the audit entry, then the synthetic layer entry, for the label
              AuditEntry ancestorEntry = ViewModel?.FindAuditEntryById(ancestor.Id);
              if (ancestorEntry == null && ViewModel != null)
                ancestorEntry = ViewModel.FindSyntheticLayerEntry(ancestor.Id);
              string ancestorName = DisplayNameForEntry(ancestorEntry, ancestor.Id);
              m_expandStack.Add(new ExpandLevel { ElementId = ancestor.Id, Name = ancestorName });
            }
          }
        }

        // For the label, the regular audit entry is tried first, then the synthetic layer entry,
        // then DisplayNameForEntry falls back to the id text.
        AuditEntry targetEntry = ViewModel?.FindAuditEntryById(id);
        if (targetEntry == null && ViewModel != null)
          targetEntry = ViewModel.FindSyntheticLayerEntry(id);

        targetName = DisplayNameForEntry(targetEntry, id);
      }

      // The target is pushed last, so UpdateBreadcrumbs shows it as the bold current level.
      m_expandStack.Add(new ExpandLevel { ElementId = id, Name = targetName });

      // A sorted copy becomes Elements, so the list inside the full tree keeps its own order.
      Elements = subElements.OrderByDescending(e => e.SizeInBytes).ToList();
      m_expandRootId = id;

      // The old selection is cleared after the relayout, since its rectangle is usually not part
      // of the new level.
      DisplayTreeMap(TreeMapDrawable);
      SelectionRectangle = Rectangle.Empty;
      SelectedRectangleId = null;
      SelectionPath.Clear();
      UpdateBreadcrumbs();
      TreeMapDrawable.Invalidate();

      // The expanded item becomes the selection elsewhere, with this view as source so the echo is
      // ignored.
      ViewModel?.SetSelectedEntry(id, this);
      ViewModel?.NotifyExpand(id);
      ViewModel?.NotifyExpandRootChanged(m_expandRootId);
    }

    /// <summary>
    /// Goes back to a breadcrumb level. Level 0 is the full tree. A higher level truncates the
    /// stack to that many entries and replays them from m_allElements. With a stack of [Objects,
    /// Layer A, Layer B], level 2 keeps [Objects, Layer A] and shows Layer A's children.
    /// </summary>
    public void ExpandToLevel(int levelIndex)
    {
      // Same as ExpandIntoElement: treemap rebuild invalidates all current rectangle positions
      CancelHover();

      // Index 0 or below means the "All Tables" breadcrumb: everything is shown and there is no
      // expand root.
      if (levelIndex <= 0)
      {
        m_expandStack.Clear();
        Elements = m_allElements;
        m_expandRootId = null;
      }
      else
      {
        // An index at or past the stack length, the current level or beyond, changes nothing.
        if (levelIndex >= m_expandStack.Count) return;

        // Entries from levelIndex onward are removed; the ones left are replayed in order below.
        m_expandStack.RemoveRange(levelIndex, m_expandStack.Count - levelIndex);
        Elements = m_allElements;

        // Ends as the id of the last level that could be replayed, which may be earlier than the
        // last stack entry.
        Guid? newRootId = null;
        // Each stack entry narrows Elements by one step, starting from the full tree.
        foreach (ExpandLevel es in m_expandStack)
        {
          List<Element<string>> sourceList;

          // Handle smaller items sources dynamically during path recreation
          if (ViewModel != null && ViewModel.SmallerItemsIds.Contains(es.ElementId) && ViewModel.SmallerItemsChildIds.TryGetValue(es.ElementId, out List<Guid> childIds))
          {
            // A group level is rebuilt from its members in the same way ExpandIntoElement selected
            // them.
            HashSet<Guid> childIdSet = new HashSet<Guid>(childIds);

            if (es.ElementId == FileAuditor.RootSmallerItemsId)
            {
              sourceList = m_allElements;
            }
            else
            {
              Guid parentElementId = FileAuditor.GenerateSmallerItemsId(es.ElementId);
              Element<string> parentElement = FindElementById(parentElementId, m_allElements);
              // When the parent cannot be found, members are searched in the top-level list
              // instead.
              sourceList = parentElement?.SubElements ?? m_allElements;
            }

            Elements = sourceList.Where(e => childIdSet.Contains(e.Id))
                                 .OrderByDescending(e => e.SizeInBytes).ToList();
            newRootId = es.ElementId;
            continue;
          }

          // The search is recursive, so an entry several levels below the previous one is still
          // found.
          Element<string> next = FindElementById(es.ElementId, Elements);
          if (next == null || next.SubElements == null || next.SubElements.Count == 0)
            break;

          Elements = next.SubElements.OrderByDescending(e => e.SizeInBytes).ToList();
          newRootId = es.ElementId;
        }

        // The stack is not trimmed when the replay stops early, so the breadcrumbs can name a
        // deeper level than the one shown.
        m_expandRootId = newRootId;
      }

      DisplayTreeMap(TreeMapDrawable);
      SelectionRectangle = Rectangle.Empty;
      SelectedRectangleId = null;
      SelectionPath.Clear();
      UpdateBreadcrumbs();
      TreeMapDrawable.Invalidate();

      ViewModel?.NotifyExpandRootChanged(m_expandRootId);
    }

    /// <summary>
    /// Created by UpdateTreemap; before that it is null and UpdateBreadcrumbs does nothing.
    /// </summary>
    private StackLayout m_breadcrumbBar;

    /// <summary>
    /// Rebuilds the breadcrumb bar from m_expandStack. "All Tables" is a link when expanded and a
    /// bold label at the root, each level follows a separator, and the last level is bold while the
    /// others are links. A stack of [Objects, Layer A] shows All Tables (link) › Objects (link to
    /// level 1) › Layer A (bold).
    /// </summary>
    private void UpdateBreadcrumbs()
    {
      if (m_breadcrumbBar == null) return;

      m_breadcrumbBar.Items.Clear();

      // At the root there is nowhere to go back to, so "All Tables" is not clickable.
      if (m_expandStack.Count > 0)
      {
        LinkButton allTablesLink = new LinkButton { Text = Localization.LocalizeString("All Tables", 3611) };
        allTablesLink.Click += (s, e) => ExpandToLevel(0);
        m_breadcrumbBar.Items.Add(allTablesLink);
      }
      else
      {
        m_breadcrumbBar.Items.Add(new Label { Text = Localization.LocalizeString("All Tables", 3611), Font = SystemFonts.Bold() });
      }

      for (int i = 0; i < m_expandStack.Count; i++)
      {
        m_breadcrumbBar.Items.Add(new Label { Text = " › " });

        if (i == m_expandStack.Count - 1)
        {
          m_breadcrumbBar.Items.Add(new Label { Text = m_expandStack[i].Name, Font = SystemFonts.Bold() });
        }
        else
        {
          // A per-iteration copy is needed because lambdas capture the for-loop variable itself,
          // which would hold the final count by the time a link is clicked.
          int levelIndex = i + 1;
          LinkButton link = new LinkButton { Text = m_expandStack[i].Name };
          link.Click += (s, e) => ExpandToLevel(levelIndex);
          m_breadcrumbBar.Items.Add(link);
        }
      }
    }

    /// <summary>
    /// Full element tree built by UpdateTreemap; navigation and status updates start from it.
    /// </summary>
    private List<Element<string>> m_allElements;
    /// <summary>
    /// Id of the current expand root, or null at the file root; DisplayTreeMap passes it on to find
    /// the smaller-items group for this level.
    /// </summary>
    private Guid? m_expandRootId;
    private Guid? m_rightClickSelectedId;

    /// <summary>
    /// Changes the expand level so the given element can be reached, then selects it. It finds the
    /// element's path in the full tree and keeps the deepest breadcrumb level that is a proper
    /// ancestor, or returns to the root when none is. Does nothing when the id is not in the tree.
    /// </summary>
    private void NavigateToShowElement(Guid id)
    {
      if (m_allElements == null) return;

      // The path runs from a top-level element down to the target and includes both.
      List<Element<string>> pathToTarget = FindPathToElement(id, m_allElements);
      if (pathToTarget == null || pathToTarget.Count == 0) return;

      // A top-level element is visible only at the root.
      if (pathToTarget.Count == 1)
      {
        ExpandToLevel(0);
        SelectRectangleInTree(id);
        return;
      }

      // Checks from the deepest level outward, so as much of the current navigation as possible is
      // kept.
      for (int level = m_expandStack.Count - 1; level >= 0; level--)
      {
        Guid expandId = m_expandStack[level].ElementId;
        int indexInPath = pathToTarget.FindIndex(p => p.Id == expandId);

        // The level must appear before the target on the path; the target itself as the expand
        // root would show only its children. For a stack of [Objects, Layer A] and a target under
        // Layer B, Layer A is not on the path, while Objects is, so level 1 with root Objects is
        // shown.
        if (indexInPath >= 0 && indexInPath < pathToTarget.Count - 1)
        {
          ExpandToLevel(level + 1);
          SelectRectangleInTree(id);
          return;
        }
      }

      // No level on the stack lies above the target, so the search starts again from the root.
      ExpandToLevel(0);
      SelectRectangleInTree(id);
    }

    /// <summary>
    /// Picks a label: the fallback id without an entry, the name for tables, the name or "Layer n"
    /// for layer entries, otherwise the name or the object type's name. A layer entry with index 3
    /// and a blank name gives "Layer 3".
    /// </summary>
    private static string DisplayNameForEntry(AuditEntry entry, Guid fallbackId)
    {
      if (entry == null) return fallbackId.ToString();

      if (entry.IsTable)
      {
        if (string.IsNullOrWhiteSpace(entry.Name)) return fallbackId.ToString();
        return entry.Name;
      }

      // Layer entries without a name are labelled by their index, so unnamed layers can still be
      // told apart.
      if (entry.ContainingTable == ArchiveTableType.Layer)
      {
        if (string.IsNullOrWhiteSpace(entry.Name)) return $"Layer {entry.LayerIndex}";
        return entry.Name;
      }

      // Entries without a name show their object type's name, such as "Brep".
      if (string.IsNullOrWhiteSpace(entry.Name))
        return entry.ObjectType.ToString();

      return entry.Name;
    }

    /// <summary>
    /// Depth-first search returning the first element with the id, or null when the list is null or
    /// holds no match.
    /// </summary>
    private Element<string> FindElementById(Guid id, List<Element<string>> elements)
    {
      if (elements == null) return null;

      foreach (Element<string> e in elements)
      {
        if (e.Id == id) return e;

        Element<string> found = FindElementById(id, e.SubElements);
        if (found != null) return found;
      }

      return null;
    }

    /// <summary>
    /// Depth-first search returning the elements from the top of the given list down to the match,
    /// both included, or null when there is no match. Each level inserts its element at the front
    /// on the way back, so the list reads from the top down.
    /// </summary>
    private List<Element<string>> FindPathToElement(Guid id, List<Element<string>> elements)
    {
      if (elements == null) return null;

      foreach (Element<string> e in elements)
      {
        if (e.Id == id) return new List<Element<string>> { e };

        List<Element<string>> subPath = FindPathToElement(id, e.SubElements);
        if (subPath != null)
        {
          subPath.Insert(0, e);
          return subPath;
        }
      }

      return null;
    }
  }
}
