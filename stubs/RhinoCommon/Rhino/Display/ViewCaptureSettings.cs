// Stand-in for the CAD host's print and capture settings: the page, its area, the viewport and
// what to draw; it maps model points onto the page.
using System;
using System.Collections.Generic;
using System.Drawing;
using Rhino.Geometry;

namespace Rhino.Display
{
  public class ViewCaptureSettings : IDisposable
  {
    /// <summary>The settings hold nothing to release.</summary>
    public void Dispose() { }
    RhinoViewport m_viewport;
    bool m_scale_to_fit;

    public ViewCaptureSettings() { }
    /// <summary>Settings for capturing a whole layout page (its size in millimetres) at the resolution.</summary>
    public ViewCaptureSettings(RhinoPageView sourcePageView, double dpi)
      : this(sourcePageView, new Size((int)Math.Round((sourcePageView?.PageWidth ?? 0) / 25.4 * dpi), (int)Math.Round((sourcePageView?.PageHeight ?? 0) / 25.4 * dpi)), dpi) { }
    /// <summary>Settings for capturing the view's active viewport onto a whole page of the size (in dots) at the resolution.</summary>
    public ViewCaptureSettings(RhinoView sourceView, Size mediaSize, double dpi)
    {
      Document = sourceView?.Document;
      SetViewport(sourceView?.ActiveViewport);
      SetLayout(mediaSize, new Rectangle(System.Drawing.Point.Empty, mediaSize));
      Resolution = dpi;
    }
    /// <summary>Writes the capture options to a child of the settings with the name.</summary>
    public void Save(string name, PersistentSettings settings)
    {
      var s = settings.AddChild(name);
      s.SetDouble("Resolution", Resolution); s.SetDouble("DefaultPrintWidthMillimeters", DefaultPrintWidthMillimeters);
      s.SetBool("DrawBackground", DrawBackground); s.SetBool("DrawGrid", DrawGrid); s.SetBool("DrawAxis", DrawAxis);
      s.SetBool("DrawSelectedObjectsOnly", DrawSelectedObjectsOnly); s.SetBool("RasterMode", RasterMode); s.SetBool("DrawMargins", DrawMargins);
      s.SetBool("DrawClippingPlanes", DrawClippingPlanes); s.SetBool("ApplyDisplayModeThicknessScales", ApplyDisplayModeThicknessScales);
    }
    /// <summary>Reads the capture options written by Save; options not found keep their values.</summary>
    public void Load(string name, PersistentSettings settings)
    {
      if (!settings.TryGetChild(name, out var s)) return;
      Resolution = s.GetDouble("Resolution", Resolution); DefaultPrintWidthMillimeters = s.GetDouble("DefaultPrintWidthMillimeters", DefaultPrintWidthMillimeters);
      DrawBackground = s.GetBool("DrawBackground", DrawBackground); DrawGrid = s.GetBool("DrawGrid", DrawGrid); DrawAxis = s.GetBool("DrawAxis", DrawAxis);
      DrawSelectedObjectsOnly = s.GetBool("DrawSelectedObjectsOnly", DrawSelectedObjectsOnly); RasterMode = s.GetBool("RasterMode", RasterMode); DrawMargins = s.GetBool("DrawMargins", DrawMargins);
      DrawClippingPlanes = s.GetBool("DrawClippingPlanes", DrawClippingPlanes); ApplyDisplayModeThicknessScales = s.GetBool("ApplyDisplayModeThicknessScales", ApplyDisplayModeThicknessScales);
    }

    public RhinoDoc Document { get; set; }
    /// <summary>Dots per inch of the page.</summary>
    public double Resolution { get; set; } = 72.0;
    /// <summary>The print width of curves whose plot weight is the default.</summary>
    public double DefaultPrintWidthMillimeters { get; set; } = 0.25;
    public bool DrawBackground { get; set; } = true;
    public bool DrawGrid { get; set; } = true;
    public bool DrawAxis { get; set; } = true;
    public bool DrawSelectedObjectsOnly { get; set; }
    public bool RasterMode { get; set; }
    public bool DrawMargins { get; set; }
    public bool DrawClippingPlanes { get; set; }
    public bool ApplyDisplayModeThicknessScales { get; set; }

    /// <summary>The page size in dots.</summary>
    public Size MediaSize { get; private set; }
    /// <summary>The area of the page the view is drawn in, in dots.</summary>
    public Rectangle CropRectangle { get; private set; }

    public bool SetLayout(Size mediaSize, Rectangle cropRectangle)
    {
      if (mediaSize.Width <= 0 || mediaSize.Height <= 0 || cropRectangle.Width <= 0 || cropRectangle.Height <= 0) return false;
      MediaSize = mediaSize;
      CropRectangle = cropRectangle;
      return true;
    }

    public bool SetViewport(RhinoViewport viewport)
    {
      if (viewport == null) return false;
      m_viewport = viewport;
      // The viewport's document is the one captured when none was set.
      if (Document == null) Document = viewport.ParentView?.Document;
      return true;
    }

    public void SetModelScaleToFit(bool promptOnChange) { m_scale_to_fit = true; }

    public enum ViewAreaMapping { View, Extents, Window }
    /// <summary>Which area of the view the page captures.</summary>
    public ViewAreaMapping ViewArea { get; set; }
    /// <summary>A page size, an area on it and a viewport are set.</summary>
    public bool IsValid => m_viewport != null && MediaSize.Width > 0 && MediaSize.Height > 0 && CropRectangle.Width > 0 && CropRectangle.Height > 0;
    public RhinoViewport GetViewport() { return m_viewport; }
    /// <summary>The margins: the space between the page edges and the drawn area, in the units.</summary>
    public bool GetMargins(UnitSystem lengthUnits, out double left, out double top, out double right, out double bottom)
    {
      double toUnits = Resolution > 0 ? 25.4 / Resolution * RhinoMath.UnitScale(UnitSystem.Millimeters, lengthUnits) : 0;
      left = CropRectangle.Left * toUnits;
      top = CropRectangle.Top * toUnits;
      right = (MediaSize.Width - CropRectangle.Right) * toUnits;
      bottom = (MediaSize.Height - CropRectangle.Bottom) * toUnits;
      return Resolution > 0;
    }
    /// <summary>The settings have no native object: a zero pointer.</summary>
    internal IntPtr ConstPointer() { return IntPtr.Zero; }

    /// <summary>The objects the capture draws: visible ones, or only the selected ones when asked.</summary>
    internal List<DocObjects.RhinoObject> ObjectsToDraw()
    {
      var list = new List<DocObjects.RhinoObject>();
      if (Document == null) return list;
      foreach (var obj in Document.Objects)
      {
        if (!obj.Visible) continue;
        if (DrawSelectedObjectsOnly && obj.IsSelected(false) == 0) continue;
        list.Add(obj);
      }
      return list;
    }

    /// <summary>Dots per millimetre of the page.</summary>
    internal double DotsPerMillimeter => Resolution / 25.4;

    /// <summary>
    /// Maps model points onto the page. The view is a parallel projection along the viewport's
    /// camera; with scale-to-fit the objects fill the crop area (less a small margin), otherwise one model unit prints at
    /// its true size around the camera target.
    /// </summary>
    internal Func<Point3d, PointF> PageMapping(IEnumerable<DocObjects.RhinoObject> objects)
    {
      var viewport = m_viewport ?? new RhinoViewport();
      var z = -viewport.CameraDirection;
      if (!z.Unitize()) z = Vector3d.ZAxis;
      var y = viewport.CameraUp - z * (viewport.CameraUp * z);
      if (!y.Unitize())
      {
        var cy = viewport.ConstructionPlane().YAxis;
        y = cy - z * (cy * z);
        if (!y.Unitize()) y = Vector3d.YAxis;
      }
      var x = Vector3d.CrossProduct(y, z);
      x.Unitize();
      var origin = viewport.CameraTarget;
      Func<Point3d, PointF> project = p =>
      {
        var d = p - origin;
        return new PointF((float)(d * x), (float)(d * y));
      };

      var crop = CropRectangle;
      double scale = DotsPerMillimeter * RhinoMath.UnitScale(Document?.ModelUnitSystem ?? UnitSystem.Millimeters, UnitSystem.Millimeters);
      double cx = 0, cy0 = 0;
      if (m_scale_to_fit)
      {
        double x0 = double.MaxValue, y0 = double.MaxValue, x1 = double.MinValue, y1 = double.MinValue;
        foreach (var obj in objects)
        {
          var box = obj.GetBoundingBox();
          if (!box.IsValid) continue;
          foreach (var corner in box.GetCorners())
          {
            var q = project(corner);
            x0 = Math.Min(x0, q.X); y0 = Math.Min(y0, q.Y); x1 = Math.Max(x1, q.X); y1 = Math.Max(y1, q.Y);
          }
        }
        if (x1 >= x0)
        {
          cx = (x0 + x1) / 2; cy0 = (y0 + y1) / 2;
          double w = x1 - x0, h = y1 - y0;
          if (w > RhinoMath.ZeroTolerance || h > RhinoMath.ZeroTolerance)
            scale = 0.95 * Math.Min(w > RhinoMath.ZeroTolerance ? crop.Width / w : double.MaxValue, h > RhinoMath.ZeroTolerance ? crop.Height / h : double.MaxValue);
        }
      }
      double pcx = crop.X + crop.Width / 2.0, pcy = crop.Y + crop.Height / 2.0;
      return p =>
      {
        var q = project(p);
        return new PointF((float)(pcx + (q.X - cx) * scale), (float)(pcy - (q.Y - cy0) * scale));
      };
    }
  }
}
