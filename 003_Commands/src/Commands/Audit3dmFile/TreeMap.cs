/*
 * Draws a treemap of the audited file's entries, sized by their serialized size estimates, and
 * keeps a clicked rectangle in step with the file navigator tree. UpdateTreemap converts the
 * auditor's entries into size-sorted Element trees. Treemap creates the Drawable once and lays it
 * out. DisplayTreeMap turns the elements into a Slice tree with GetSlice and then into pixel
 * rectangles with GetRectangles, which the Paint handler fills with cached gradient bitmaps. Mouse
 * clicks hit-test the shared Rectangles list to move the yellow selection outline and push the
 * chosen Id to the tree grid. Resizes are debounced through a timer that rebuilds the rectangles
 * on the UI thread.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands.Audit3dmFile
{
  /// <summary>
  /// Panel whose Content starts as a black placeholder and is replaced by the live treemap layout
  /// on each UpdateTreemap call; Elements must be set before any layout or hit-test runs.
  /// </summary>
  public class TreeMap : Panel
  {
    /// <summary>
    /// Padding around the drawable in pixels; also subtracted twice from each dimension in
    /// InitialSize.
    /// </summary>
    int m_padding = 10;

    /// <summary>
    /// Debounce timer for SizeChanged: every size change restarts it, so the layout is rebuilt only
    /// once, 200 ms after the last resize event.
    /// </summary>
    private System.Timers.Timer m_resizeTimer;
    private Guid? m_rightClickSelectedId = null;
    /// <summary>
    /// Top-level elements built by ToElements, sorted largest first; GetSlice reads them on every
    /// layout pass.
    /// </summary>
    private List<Element<string>> Elements { get; set; }
    private List<SliceRecord> SliceRecords { get; set; }
    private Drawable TreeMapDrawable { get; set; } = null;
    /// <summary>
    /// Pixel outline drawn in yellow over the map; Rectangle.Empty means nothing is drawn.
    /// </summary>
    private Rectangle SelectionRectangle { get; set; }
    
    /// <summary>
    /// Pen width of the selection outline; InsetRectangle pulls the outline in by half of it so the
    /// stroke stays inside the chosen rectangle.
    /// </summary>
    int SelectionRectangleBorderThickness { get => 4; }

    /// <summary>
    /// Flat pre-order list of laid-out rectangles, where a parent comes before the rectangles
    /// nested inside it; shared by Draw and all hit-testing.
    /// </summary>
    private List<SliceRectangle<string>> Rectangles { get; set; }
    /// <summary>
    /// One 100x100 gradient per distinct palette colour, built once in the constructor so Draw only
    /// looks them up and stretches them.
    /// </summary>
    private Dictionary<Color, Bitmap> GradientBitmaps { get; set; }
    /// <summary>
    /// Id of the rectangle under the selection outline, or null; the context menu receives
    /// Guid.Empty when it is null.
    /// </summary>
    private Guid? SelectedRectangleId { get; set; } = null;

    /// <summary>
    /// Sets a placeholder, wires the resize debounce and pre-renders a gradient for every colour
    /// either colour function can return, so Draw's dictionary lookup finds a key for any mapped
    /// type.
    /// </summary>
    public TreeMap()
    {
      Content = new DynamicLayout(
        new DynamicRow(DrawBackground(), null), // specify null to auto fill remaining area with blank panel/control
        null
      );

      m_resizeTimer = new System.Timers.Timer(200);
      m_resizeTimer.AutoReset = false;
      m_resizeTimer.Elapsed += (sender, e) =>
      {
        // System.Timers.Timer raises Elapsed on a worker thread, so the relayout and repaint are
        // marshalled onto the Eto UI thread.
        Eto.Forms.Application.Instance.Invoke(() =>
        {
          if(TreeMapDrawable != null)
          {
            DisplayTreeMap(TreeMapDrawable);
            TreeMapDrawable.Invalidate();
          }
        });
      };

      GradientBitmaps = new Dictionary<Color, Bitmap>();

      // Several enum values share a colour, so the ContainsKey check keeps one bitmap per colour
      // instead of throwing on a duplicate key.
      foreach(ObjectType ot in (ObjectType[])Enum.GetValues(typeof(ObjectType)))
      {
        Color color = GetColorForObjectType(ot);
        Bitmap bitmap = GetGradientBitMapWithColor(color);

        if(!GradientBitmaps.ContainsKey(color))
          GradientBitmaps.Add(color, bitmap);
      }

      foreach(ModelComponentType mct in (ModelComponentType[])Enum.GetValues(typeof(ModelComponentType)))
      {
        Color color = GetColorForModelComponentType(mct);
        Bitmap bitmap = GetGradientBitMapWithColor(color);

        if(!GradientBitmaps.ContainsKey(color))
          GradientBitmaps.Add(color, bitmap);
      }
    }

    /// <summary>
    /// Black drawable at the initial size, shown until UpdateTreemap swaps in the real treemap.
    /// </summary>
    private Control DrawBackground()
    {
      return new Drawable()
      {
        Size = InitialSize,
        BackgroundColor = Colors.Black
      };
    }

    /// <summary>
    /// Builds an open five-point polyline; the last point is not joined back to the first.
    /// </summary>
    GraphicsPath CreatePath()
    {
      var path = new GraphicsPath();
      //don't need to 'Explicitly close the subpath' since until you do, it is not closed.
      path.MoveTo(new PointF(10, 10));
      path.LineTo(new PointF(20, 90));
      path.LineTo(new PointF(10, 60));
      path.LineTo(new PointF(90, 80));
      path.LineTo(new PointF(60, 30));
      return path;
    }

    /// <summary>
    /// Creates the drawable and its event handlers only on the first call, so repeated updates
    /// reuse one control and never stack duplicate handlers. The layout is computed for the
    /// drawable's current size on every call.
    /// </summary>
    public Control Treemap()
    {
      if (TreeMapDrawable == null)
      {
        TreeMapDrawable = new Drawable()
        {
          Size = InitialSize,
          BackgroundColor = Colors.Black
        };

        // The context menu is attached only when the platform supports it and the audit targets
        // the open document; it asks for the selected Id at the moment it opens.
        if(Platform.Supports<ContextMenu>() && Audit3dmFileCommand.Instance.AuditThisDocument)
        {
          TreeMapDrawable.ContextMenu = FileNavigatorTreeGridView.CreateContextMenu(() =>
          {
            return SelectedRectangleId ?? Guid.Empty;
          });
        }

        // Stop then Start resets the 200 ms countdown, so a drag that resizes continuously
        // triggers only one relayout.
        TreeMapDrawable.SizeChanged += (sender, e) =>
        {
          if (m_resizeTimer != null)
          {
            m_resizeTimer.Stop();
            m_resizeTimer.Start();
          }
        };
        // Right-click picks the first rectangle in Rectangles that contains the point, which in
        // pre-order is the outermost one. The MouseDown handler added by LogEvents runs after this
        // one for the same click.
        TreeMapDrawable.MouseDown += (sender, e) => 
        {
          if(e.Buttons == MouseButtons.Alternate) 
          {
            foreach (var rectangle in Rectangles)
            {
              Rectangle r = new Rectangle(rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height);

              if (r.Contains((Point)e.Location))
              {
                m_rightClickSelectedId = rectangle.Id;
                SelectRectangleInTree(rectangle.Id);
                break;
              }
            }
          }
        };

        // Adds logging handlers, including the MouseDown handler that drives left- and right-click
        // selection by location.
        LogEvents(TreeMapDrawable);
      }

      // Computes rectangles for the drawable's current size; with a fresh drawable this is
      // InitialSize.
      DisplayTreeMap(TreeMapDrawable);

      // Layout

      var layout = new DynamicLayout
      {
        Padding = new Padding(m_padding, m_padding),
        Spacing = new Size(5, 5)
      };

      layout.Add(TreeMapDrawable, yscale: true, xscale: true);

      return layout;
    }

    /// <summary>
    /// Resets slice records and the outline, then rebuilds Elements from the auditor and replaces
    /// Content with the treemap layout.
    /// </summary>
    public void UpdateTreemap()
    {
      SliceRecords = new List<SliceRecord>();
      SelectionRectangle = Rectangle.Empty;

      Elements = ToElements(Audit3dmFileCommand.Auditor.AuditEntries);

      Content = new DynamicLayout(
        new DynamicRow(Treemap(), null), // specify null to auto fill remaining area with blank panel/control
        null
      );
    }

    /// <summary>
    /// Splits along the longer side first: a 925x670 drawable gives a horizontal split. Elements go
    /// through GetSlice with 0.35 as the share taken into the first sub-slice, then become pixel
    /// rectangles. Empty Elements yield a null slice and no rectangles.
    /// </summary>
    public void DisplayTreeMap(Drawable drawable)
    {
      int Width = drawable.Size.Width;
      int Height = drawable.Size.Height;

      var isHorizontalSplit = Width >= Height;
      var slice = GetSlice(Elements, 1, 0.35, isHorizontalSplit);

      Rectangles = GetRectangles(slice, Width, Height).ToList();
      // Removing before adding keeps exactly one Paint subscription however often this runs.
      drawable.Paint -= OnDrawablePaint; // Remove the old event handler if exists
      drawable.Paint += OnDrawablePaint;
    }

    private void OnDrawablePaint(object sender, PaintEventArgs pe)
    {
      Draw(pe.Graphics);
    }

    /// <summary>
    /// Rectangles are in pre-order, so nested rectangles paint over their parents. The selection
    /// outline is drawn last so it stays on top.
    /// </summary>
    private void Draw(Graphics g)
    {

      foreach(var rectangle in Rectangles)
      {
        var r = new RectangleF(rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height);
        // The 100x100 gradient is stretched to each rectangle's size, so every rectangle shows the
        // full colour-to-white ramp.
        g.DrawImage(GradientBitmaps[rectangle.Color], r);
        g.DrawRectangle(new Pen(Colors.Black, 1), r);
      }

      if (!SelectionRectangle.IsEmpty)
      {
        using (var selectionPen = new Pen(Colors.Yellow, SelectionRectangleBorderThickness))
        {
          g.DrawRectangle(selectionPen, SelectionRectangle);
        }
      }
    }
    /// <summary>
    /// Fills a 100x100 RGBA bitmap with a linear gradient from the colour at the top-left corner
    /// toward white.
    /// </summary>
    private static Bitmap GetGradientBitMapWithColor(Color color)
    {
      SizeF resultSize = new SizeF(100, 100);
      Size bitMapSize = new Size(100, 100);
      RectangleF area = new RectangleF(resultSize);

      // Create a Bitmap object and a Graphics object.
      Bitmap bitMap = new Bitmap(bitMapSize, PixelFormat.Format32bppRgba);
      using (Graphics g = new Graphics(bitMap))
      {
        // Create the source and destination points for a Linear gradient.
        PointF sourcePoint = new PointF(0, 0);
        // The end point (120, 130) lies outside the bitmap, so the bottom-right corner stops short
        // of pure white.
        PointF destinationPoint = new PointF(resultSize.Width * 1.2f, resultSize.Height * 1.3f);

        LinearGradientBrush brush = new LinearGradientBrush(color, Colors.White, sourcePoint, destinationPoint);
        g.FillRectangle(brush, area);
      }

      return bitMap;
    }
    /// <summary>
    /// Starts from a full-size root rectangle at the origin, then trims any rectangle whose right
    /// or bottom edge passes the area. Rounding in the recursion can overshoot the edge: at width 3
    /// with two 0.5 slices, both round to 2, so the second would end at 4 and is clipped to width
    /// 1.
    /// </summary>
    public IEnumerable<SliceRectangle<T>> GetRectangles<T>(Slice<T> slice, int width, int height)
    {
      var area = new SliceRectangle<T>
      {
        Slice = slice,
        Width = width,
        Height = height
      };

      var isHorizontalSplit = width >= height;

      foreach (var rect in GetRectangles(area, isHorizontalSplit))
      {
        if (rect.X + rect.Width > area.Width)
          rect.Width = area.Width - rect.X;
        if (rect.Y + rect.Height > area.Height)
          rect.Height = area.Height - rect.Y;

        yield return rect;
      }

    }

    /// <summary>
    /// Recursively maps a slice to pixel rectangles. Each sub-slice gets a strip of the parent
    /// whose length is its Size fraction times the parent's width or height. Each strip's
    /// orientation is chosen again from its own aspect ratio.
    /// </summary>
    private IEnumerable<SliceRectangle<T>> GetRectangles<T>(SliceRectangle<T> sliceRectangle, bool isHorizontalSplit)
    {
      // A leaf becomes one rectangle only if it holds exactly one element; its colour comes from
      // the object type, or from the model component type when the object type is None. A null
      // slice produces nothing.
      if (sliceRectangle.Slice == null || sliceRectangle.Slice.SubSlices == null || !sliceRectangle.Slice.SubSlices.Any())
      {
        // no subslices, just return the whole area
        if (sliceRectangle.Slice != null && sliceRectangle.Slice.Elements.Count() == 1)
        {
          var element = sliceRectangle.Slice.Elements.First();
          sliceRectangle.Id = element.Id;
          sliceRectangle.Color = GetColorForObjectType(element.ObjectType);

          if(element.ObjectType == ObjectType.None)
          {
            //check if it has a model component type
            sliceRectangle.Color = GetColorForModelComponentType(element.ModelComponentType);
          }

          yield return sliceRectangle;

        }

        yield break;
      }

      var currentPos = 0;

      // A single-element slice with children also yields its own full area. It becomes the outer
      // rectangle that click selection can step in from.
      if(sliceRectangle.Slice.Elements.Count()==1)
      {
        // This will be the meta data area for the parent
        var element = sliceRectangle.Slice.Elements.First();
        sliceRectangle.Id = element.Id;
        sliceRectangle.Color = GetColorForObjectType(element.ObjectType);

        yield return sliceRectangle;
      }

      // Strips are laid end to end from currentPos. Sub-slice sizes from GetSlice add up to 1, so
      // they cover the parent apart from rounding: 0.5 of 101 rounds to even, 50, leaving a
      // one-pixel gap after two strips.
      foreach (var subSlice in sliceRectangle.Slice.SubSlices)
      {
        var subRect = new SliceRectangle<T>
        {
          Slice = subSlice
        };

        int rectSize;

        if (isHorizontalSplit)
        {
          // subdivide horizontally
          rectSize = (int)Math.Round(sliceRectangle.Width * subSlice.Size);

          subRect.X = sliceRectangle.X + currentPos;
          subRect.Y = sliceRectangle.Y;
          subRect.Width = rectSize;
          subRect.Height = sliceRectangle.Height;
        }
        else
        {
          // subdivide vertically
          rectSize = (int)Math.Round(sliceRectangle.Height * subSlice.Size);

          subRect.X = sliceRectangle.X;
          subRect.Y = sliceRectangle.Y + currentPos;
          subRect.Width = sliceRectangle.Width;
          subRect.Height = rectSize;
        }

        currentPos += rectSize;

        // A wide strip is split across its width next and a tall one down its height, regardless
        // of the split flag GetSlice was given.
        var nextIsHorizontalSplit = subRect.Width >= subRect.Height;

        foreach (var sr in GetRectangles(subRect, nextIsHorizontalSplit))
          yield return sr;
      }
    }

    /// <summary>
    /// Builds a binary slice tree whose Size values are fractions of their parent. A single element
    /// becomes a slice holding one sub-slice, made from its children, with Size 1. Several elements
    /// are split into a leading group and the rest. Example: sizes 50, 30, 20 with width 0.35 give
    /// a 0.5 slice of [50] and a 0.5 slice of [30, 20], which is split again.
    /// </summary>
    public Slice<T> GetSlice<T>(IEnumerable<Element<T>> elements, double totalSize, double sliceWidth, bool isHorizontalSplit)
    {
      if (!elements.Any())
        return null;

      if (elements.Count() == 1)
      {
        var element = elements.First();
        List<Slice<T>> subSlices = null;

        if (element.SubElements != null && element.SubElements.Count > 0)
        {

          var elementsTotalSize = element.SubElements.Sum(e => e.SerializedSizeEstimate);

          subSlices = new List<Slice<T>>();

          // The children fill the whole of this element's area, so their slice is built with
          // totalSize 1 and the opposite split flag.
          Slice<T> slice = GetSlice(element.SubElements, 1, sliceWidth, !isHorizontalSplit);
          if (slice != null)
            subSlices.Add(slice);
        }

        return new Slice<T> { Elements = elements, Size = totalSize, SubSlices = subSlices };
      }

      // Recursively divide the slices
      var result = GetElementsForSlice(elements, sliceWidth);
      // Sub-slices follow the input order, so the largest elements, taken first, land at the start
      // of the strip.
      var subSlicesList = new List<Slice<T>>();

      var subSlice1 = GetSlice(result.Elements, result.ElementsSize, sliceWidth, isHorizontalSplit);
      Slice<T> subSlice2 = null;
      // ElementsSize is a share of this call's elements, so the remainder share is its complement
      // within the same parent.
      var remainingSize = 1 - result.ElementsSize;

      // When the leading group already covers the whole share, the rest get no slice and no
      // rectangle. Sizes 10, 0, 0 give 1.0 for the first, so the two zero-sized elements are
      // dropped.
      if (result.RemainingElements.Any() && remainingSize > 0)
      {
        subSlice2 = GetSlice(result.RemainingElements, remainingSize, sliceWidth, !isHorizontalSplit);
      }

      if (subSlice1 != null)
        subSlicesList.Add(subSlice1);
      if (subSlice2 != null)
        subSlicesList.Add(subSlice2);

      return new Slice<T> { Elements = elements, Size = totalSize, SubSlices = subSlicesList };
    }

    /// <summary>
    /// Takes elements in order until their share of the total passes sliceWidth. The check comes
    /// before each add, so the first element is always taken, and so is the element that crosses
    /// the limit.
    /// </summary>
    private SliceResult<T> GetElementsForSlice<T>(IEnumerable<Element<T>> elements, double sliceWidth)
    {
      var resultElements = new List<Element<T>>();
      var remainingElements = new List<Element<T>>();
      double elementsSize = 0;

      double elementsTotalSize = elements.Sum(x => x.SerializedSizeEstimate);

      foreach (var element in elements)
      {
        if (elementsSize > sliceWidth)
        {
          remainingElements.Add(element);
        }
        else
        {
          // With a zero total, every element counts as 1/count. For four zero-sized elements, the
          // first two are taken (0.25, then 0.5) and the other two remain.
          resultElements.Add(element);
          // calculate how much space we have taken up
          elementsSize += elementsTotalSize > 0 ? ((double)element.SerializedSizeEstimate / (double)elementsTotalSize) : 1.0 / elements.Count();
        }
      }

      var result = new SliceResult<T>
      {
        Elements = resultElements,
        ElementsSize = elementsSize,
        RemainingElements = remainingElements
        
      };

      return result;
    }

    /// <summary>
    /// Maps an object type to a palette colour, several types sharing one. Any unlisted value gets
    /// Gray3, which InstanceReference also uses.
    /// </summary>
    public static Color GetColorForObjectType(ObjectType objectType)
    {
      Color color;

      switch (objectType)
      {
        case Rhino.DocObjects.ObjectType.None:
          color = OpenColor.Gray4; // Gray want a neturals that stand out from the white and black
          break;
        case Rhino.DocObjects.ObjectType.Annotation:
          color = OpenColor.Gray9;
          break;
        case Rhino.DocObjects.ObjectType.Brep:
          color = OpenColor.Indigo4;
          break;
        case Rhino.DocObjects.ObjectType.BrepLoop:
          color = OpenColor.Indigo9;
          break;
        case Rhino.DocObjects.ObjectType.BrepVertex:
          color = OpenColor.Indigo9;
          break;
        case Rhino.DocObjects.ObjectType.Cage:
          color = OpenColor.Yellow4;
          break;
        case Rhino.DocObjects.ObjectType.ClipPlane:
          color = OpenColor.Gray6;
          break;
        case Rhino.DocObjects.ObjectType.Curve:
          color = OpenColor.Gray4;
          break;
        case Rhino.DocObjects.ObjectType.Detail:
          color = OpenColor.Gray4;
          break;
        case Rhino.DocObjects.ObjectType.Extrusion:
          color = OpenColor.Blue6;
          break;
        case Rhino.DocObjects.ObjectType.Hatch:
          color = OpenColor.Gray9;
          break;
        case Rhino.DocObjects.ObjectType.InstanceDefinition:
          color = OpenColor.Gray4;
          break;
        case Rhino.DocObjects.ObjectType.InstanceReference:
          color = OpenColor.Gray3;
          break;
        case Rhino.DocObjects.ObjectType.Light:
          color = OpenColor.Orange5;
          break;
        case Rhino.DocObjects.ObjectType.Mesh:
          color = OpenColor.Grape4;
          break;
        case Rhino.DocObjects.ObjectType.MeshEdge:
          color = OpenColor.Grape7;
          break;
        case Rhino.DocObjects.ObjectType.MeshFace:
          color = OpenColor.Grape6;
          break;
        case Rhino.DocObjects.ObjectType.MeshVertex:
          color = OpenColor.Grape2;
          break;
        case Rhino.DocObjects.ObjectType.MorphControl:
          color = OpenColor.Yellow5;
          break;
        case Rhino.DocObjects.ObjectType.Phantom:
          color = OpenColor.Yellow4;
          break;
        case Rhino.DocObjects.ObjectType.Point:
          color = OpenColor.Gray9;
          break;
        case Rhino.DocObjects.ObjectType.PointSet:
          color = OpenColor.Gray9;
          break;
        case Rhino.DocObjects.ObjectType.SubD:
          color = OpenColor.Cyan3;
          break;
        case Rhino.DocObjects.ObjectType.Surface:
          color = OpenColor.Blue4;
          break;
        case Rhino.DocObjects.ObjectType.TextDot:
          color = OpenColor.Gray7;
          break;
        default:
          color = OpenColor.Gray3; // Gray want a neturals that stand out from the white and black
          break;
      }

      return color;
    }

    /// <summary>
    /// Colour for entries whose object type is None, based on their model component kind; unlisted
    /// values fall back to Gray3.
    /// </summary>
    public static Color GetColorForModelComponentType(ModelComponentType componentType)
    {
      Color color;

      switch (componentType)
      {
        case Rhino.DocObjects.ModelComponentType.Image:
          color = OpenColor.Gray4;
          break;
        case Rhino.DocObjects.ModelComponentType.TextureMapping:
          color = OpenColor.Gray9;
          break;
        case Rhino.DocObjects.ModelComponentType.RenderMaterial:
          color = OpenColor.Indigo4;
          break;
        case Rhino.DocObjects.ModelComponentType.LinePattern:
          color = OpenColor.Indigo9;
          break;
        case Rhino.DocObjects.ModelComponentType.Layer:
          color = OpenColor.Red7;
          break;
        case Rhino.DocObjects.ModelComponentType.Group:
          color = OpenColor.Yellow4;
          break;
        case Rhino.DocObjects.ModelComponentType.TextStyle:
          color = OpenColor.Gray6;
          break;
        case Rhino.DocObjects.ModelComponentType.DimStyle:
          color = OpenColor.Gray4;
          break;
        case Rhino.DocObjects.ModelComponentType.HatchPattern:
          color = OpenColor.Gray4;
          break;
        case Rhino.DocObjects.ModelComponentType.InstanceDefinition:
          color = OpenColor.Blue6;
          break;
        case Rhino.DocObjects.ModelComponentType.RenderLight:
          color = OpenColor.Gray9;
          break;
        case Rhino.DocObjects.ModelComponentType.ModelGeometry:
          color = OpenColor.Gray4;
          break;
        case Rhino.DocObjects.ModelComponentType.HistoryRecord:
          color = OpenColor.Orange5;
          break;
        case Rhino.DocObjects.ModelComponentType.RenderContent:
          color = OpenColor.Grape4;
          break;
        case Rhino.DocObjects.ModelComponentType.SectionStyle:
          color = OpenColor.Grape7;
          break;
        case Rhino.DocObjects.ModelComponentType.Unset:
          color = OpenColor.Gray3;
          break;
        case Rhino.DocObjects.ModelComponentType.ObsoleteValue:
          color = OpenColor.Gray3;
          break;
        case Rhino.DocObjects.ModelComponentType.Mixed:
          color = OpenColor.Indigo1;
          break;
        default:
          color = OpenColor.Gray3;
          break;
      }

      return color;
    }

    // This is used to help with the dev experience i.e. understanding the output
    private void LogMouseEvent(object sender, string type, MouseEventArgs e)
    {
      Log.Write(sender, "{0}, Location: {1}, Buttons: {2}, Modifiers: {3}, Delta: {4}", type, e.Location, e.Buttons, e.Modifiers, e.Delta);
    }

    /// <summary>
    /// Logs each mouse event on the control. MouseDown also runs location-based selection, so every
    /// button press moves the outline and the tree selection.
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
        SelectRectangleInTree(e.Location);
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
    /// Ids of the rectangles reached by the current run of clicks, starting with the first one
    /// picked; it tells a new pick apart from a step inward.
    /// </summary>
    private List<Guid> SelectionPath { get; set; } = new List<Guid>();

    /// <summary>
    /// Hit-tests the nested rectangles under the point. A first click, or a click outside the
    /// selection path, picks the largest containing rectangle. Clicking the current selection again
    /// steps one level inward. The result is pushed to the navigator tree and the map is repainted.
    /// </summary>
    public void SelectRectangleInTree(PointF location)
    {
      // Get all rectangles that contain the location
      var visibleRectangles = Rectangles.Where(r => new Rectangle(r.X, r.Y, r.Width, r.Height).Contains((Point)location)).ToList();

      if (visibleRectangles.Count == 0)
      {
        // If there is no rectangle at the location, clear the selection
        SelectionRectangle = Rectangle.Empty;
        SelectedRectangleId = null;
        SelectionPath.Clear();
        TreeMapDrawable.Invalidate();
        return;
      }

      // Sort those rectangles by size - smallest first
      visibleRectangles = visibleRectangles.OrderBy(r => r.Width * r.Height).ToList();
      // The list is ascending by area, so First is the innermost rectangle and Last the outermost.
      bool hasValidSelection = (SelectionPath.Count != 0);

      // Checks whether the click hits the rectangle that is already selected.
      var currentSelectedRect = Rectangles.FirstOrDefault(r => r.Id == SelectedRectangleId);
      var clickedSelectedRect = false;
      if (currentSelectedRect != null)
      {
        var selectedRect = new Rectangle(currentSelectedRect.X, currentSelectedRect.Y, currentSelectedRect.Width, currentSelectedRect.Height);
        if (selectedRect.Contains((Point)location))
        {
          clickedSelectedRect = true;
        }
      }

      // Checks whether the click falls inside any rectangle already on the selection path.
      var clickedInSelectionPath = false;
      if (SelectionPath.Count > 0)
      {
        foreach (var ancestorId in SelectionPath)
        {
          var ancestorRect = Rectangles.FirstOrDefault(r => r.Id == ancestorId);
          if (ancestorRect != null)
          {
            var ancestorBounds = new Rectangle(ancestorRect.X, ancestorRect.Y, ancestorRect.Width, ancestorRect.Height);
            if (ancestorBounds.Contains((Point)location))
            {
              clickedInSelectionPath = true;
              break;
            }
          }
        }
      }

      // With an empty path, the click starts a new path at the outermost rectangle under the
      // point.
      if (!hasValidSelection)
      {
        var smallestRect = visibleRectangles.Last();
        SelectionRectangle = InsetRectangle(smallestRect);
        SelectedRectangleId = smallestRect.Id;
        SelectionPath = new List<Guid> { smallestRect.Id };
      }
      else
      {
        if (clickedSelectedRect)
        {
          //**this does not work if the root tree panel is selected**
          var selectedRectIndex = visibleRectangles.FindIndex(r => r.Id == SelectedRectangleId);
          // The next smaller containing rectangle sits one index lower. At index 0 the innermost
          // is already selected, so nothing changes; at -1 the selected Id is not under the point.
          if (selectedRectIndex > 0 && selectedRectIndex < visibleRectangles.Count)
          {
            var enclosingRect = visibleRectangles[selectedRectIndex - 1];
            SelectionRectangle = InsetRectangle(enclosingRect);
            SelectedRectangleId = enclosingRect.Id;
            SelectionPath.Add(enclosingRect.Id);
          }
        }
        else if (clickedInSelectionPath)
        {
          // If the click is inside a descendant, 
          // select the first of the rectangles at the location.
          try
          {
            // The current Id is replaced in the path by the innermost rectangle under the point.
            if (SelectionPath != null && SelectionPath.Count > 0)
            {
              SelectionPath.Remove(SelectedRectangleId.Value);
              var rootParent = visibleRectangles.First();
              SelectionRectangle = InsetRectangle(rootParent);
              SelectedRectangleId = rootParent.Id;
              SelectionPath.Add(rootParent.Id);
            }
          }
          catch(Exception e)
          {
            Rhino.RhinoApp.WriteLine(e.ToString());
          }


        }
        else
        {
          // Otherwise, select the last of the rectangles at the location
          var smallestRect = visibleRectangles.Last();
          // A click outside the selection path restarts it from the outermost rectangle under the
          // point.
          SelectionRectangle = InsetRectangle(smallestRect);
          SelectedRectangleId = smallestRect.Id;
          SelectionPath = new List<Guid> { smallestRect.Id };
        }
      }

      // Pushes the chosen Id to the navigator tree grid, reached through the auditor's main
      // interface.
      var interface3dmFile = Audit3dmFileCommand.Auditor.MainInterface as MainInterface;
      var selectedId = this.SelectedRectangleId.Value;
      FileNavigatorTreeGridView treeGridView = interface3dmFile.FileNav.FileNavigatorTreeGridView;
      treeGridView.SetSelected(this.SelectedRectangleId.Value);

      TreeMapDrawable.Invalidate();
    }

    /// <summary>
    /// Outlines the rectangle with the given Id, or clears the outline if none is laid out; it
    /// leaves SelectionPath and the tree grid untouched.
    /// </summary>
    public void SelectRectangleInTree(Guid guid)
    {
      ClearSelectedRectangle();
      var selectedRectangle = Rectangles.FirstOrDefault(r => r.Id == guid);
      if (selectedRectangle != null)
      {
        SelectionRectangle = InsetRectangle(selectedRectangle);
        SelectedRectangleId = guid;
      }
      else
      {
        SelectionRectangle = Rectangle.Empty;
        SelectedRectangleId = null;
      }

      TreeMapDrawable.Invalidate();
    }

    /// <summary>
    /// Clears the outline and Id but keeps SelectionPath.
    /// </summary>
    public void ClearSelectedRectangle()
    {
      SelectionRectangle = Rectangle.Empty;
      SelectedRectangleId = null;
      TreeMapDrawable.Invalidate();
    }
    /// <summary>
    /// 945x690 minus the padding on both sides gives 925x670.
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
    /// Lays the map out again for an explicit size and moves the outline onto the selected
    /// rectangle's new bounds. If that Id no longer has a rectangle, the selection is dropped.
    /// </summary>
    public void UpdateSize(Size newSize)
    {
      if (TreeMapDrawable != null)
      {
        TreeMapDrawable.Size = newSize;
        DisplayTreeMap(TreeMapDrawable);

        // Additional logic to maintain the alignment of SelectionRectangle after resizing
        if (SelectedRectangleId != null)
        {
          var selectedRect = Rectangles.FirstOrDefault(r => r.Id == SelectedRectangleId.Value);
          if (selectedRect != null)
          {
            SelectionRectangle = InsetRectangle(selectedRect);
          }
          else
          {
            SelectionRectangle = Rectangle.Empty;
            SelectedRectangleId = null;
          }
        }
        TreeMapDrawable.Invalidate();
      }
    }

    /// <summary>
    /// A 4 px pen is centred on its path, so insetting by ceil(4/2) = 2 keeps the stroke inside:
    /// (10, 10, 100, 50) becomes (12, 12, 96, 46).
    /// </summary>
    Rectangle InsetRectangle(SliceRectangle<string> rect)
    {
      // Adjust position and size slightly to fit the inside of the rectangle
      int inset = (int)Math.Ceiling((double)SelectionRectangleBorderThickness / 2);
      int x = rect.X + inset;
      int y = rect.Y + inset;
      int width = rect.Width - 2 * inset;
      int height = rect.Height - 2 * inset;

      //don't let the calculated x,y be negative and don't let the selection square exceed the bounds of the drawable
      if (TreeMapDrawable != null)
      {
        // The result is clamped to the drawable, and the final Max calls keep a rectangle smaller
        // than the inset from getting a negative width or height.
        x = Math.Max(0, x);
        y = Math.Max(0, y);
        width = Math.Min(TreeMapDrawable.Size.Width - x, width);
        height = Math.Min(TreeMapDrawable.Size.Height - y, height);
      }

      width = Math.Max(0, width);
      height = Math.Max(0, height);

      return new Rectangle(x, y, width, height);
    }


    /// <summary>
    /// Recursively copies audit entries into elements, carrying Id, size and type data. Entries
    /// without children get an empty SubElements list rather than null.
    /// </summary>
    internal static List<Element<string>> ToElements(List<AuditEntry> entries)
    {
      List<Element<string>> elements = new List<Element<string>>();

      foreach(var entry in entries)
      {
        var element = new Element<string>
        {
          Id = entry.Id,
          SerializedSizeEstimate = entry.SerializedSizeEstimate,
          Object = entry.SerializedSizeEstimate.ToString(),
          ObjectType = entry.ObjectType,
          ModelComponentType = entry.ModelComponentType,
          SubElements = entry.Children != null && entry.Children.Count > 0 ? 
          ToElements(entry.Children).OrderByDescending(e => e.SerializedSizeEstimate).ToList() : 
          new List<Element<string>>()
        };

        elements.Add(element);
      }

      // Largest first at every level: GetElementsForSlice takes from the front, so the biggest
      // entries form the leading slices.
      var ordered = elements.OrderByDescending(e => e.SerializedSizeEstimate).ToList();

      return ordered;
    }

  }
}
