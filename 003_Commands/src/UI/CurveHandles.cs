using System.Collections.Generic;
using System.Drawing;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.UI
{
  /// <summary>
  /// Keyed list of NURBS curves whose first HandleCount control points are treated as editable
  /// handles for picking and drawing.
  /// </summary>
  public class CurveHandles
  {
    class HandleCurve
    {
      internal HandleCurve(NurbsCurve curve, int handle_count, int key)
      {
        Curve = curve;
        HandleCount = handle_count;
        Key = key;
      }
      internal NurbsCurve Curve { get; set; }
      internal int HandleCount { get; set; }
      internal int Key { get; set; }
    }

    List<HandleCurve> m_handle_curves;
    /// <summary>
    /// Created on first use so every member can call it without a null check.
    /// </summary>
    List<HandleCurve> HandleCurves
    {
      get
      {
        if (m_handle_curves == null)
          m_handle_curves = new List<HandleCurve>();
        return m_handle_curves;
      }
    }

    /// <summary>
    /// Set a handle curve.
    /// </summary>
    /// <param name="curve">Nurbs Curve.</param>
    /// <param name="handle_count">Number of editable control points in the curve.</param>
    /// <param name="key">Key to refer to this curve at a later time.</param>
    /// <returns>True on success.</returns>
    public bool SetHandleCurve(NurbsCurve curve, int handle_count, int key)
    {
      // Only 0 to 5 handles are accepted here; SetHandleCount does no range check.
      if (curve == null || handle_count < 0 || handle_count > 5)
        return false;
      
      // An existing key is overwritten rather than added twice, so each key maps to one entry.
      for (int i = 0; i < HandleCurves.Count; i++)
      {
        if (key == HandleCurves[i].Key)
        {
          HandleCurves[i].Curve = curve;
          HandleCurves[i].HandleCount = handle_count;
          return true;
        }
      }

      var hc = new HandleCurve(curve, handle_count, key);
      HandleCurves.Add(hc);

      return true;
    }

    /// <summary>
    /// Remove a handle curve.
    /// </summary>
    /// <param name="key">Key used to specify a handle curve.</param>
    /// <returns>True on success.</returns>
    public bool RemoveHandleCurve(int key)
    {
      for (int i = 0; i < HandleCurves.Count; i++)
      {
        if (key == HandleCurves[i].Key)
        {
          HandleCurves.RemoveAt(i);
          return true;
        }
      }
      return false;
    }

    public bool SetCurve(int key, NurbsCurve curve)
    {
      for (int i = 0; i < HandleCurves.Count; i++)
      {
        if (key == HandleCurves[i].Key)
        {
          // A null curve is accepted here, unlike SetHandleCurve; FindClosestHandle would then
          // fail when reading its points with handles set.
          HandleCurves[i].Curve = curve;
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Get a handle curve previously specified.
    /// </summary>
    /// <param name="key">Reference id.</param>
    /// <returns>A nurbs curve.</returns>
    public NurbsCurve Curve(int key)
    {
      NurbsCurve curve = null;
      // Scans the whole list without stopping, so with duplicate keys the last one wins; keys
      // added only through SetHandleCurve never repeat.
      for (int i = 0; i < HandleCurves.Count; i++)
      {
        if (key == HandleCurves[i].Key)
        {
          curve = HandleCurves[i].Curve;
        }
      }
      return curve;
    }

    // returns true on success
    public bool SetHandleCount(int key, int handle_count)
    {
      for (int i = 0; i < HandleCurves.Count; i++)
      {
        if (key == HandleCurves[i].Key)
        {
          HandleCurves[i].HandleCount = handle_count;
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Get the number of control points specified to be editable for a handle curve.
    /// </summary>
    /// <param name="key">Key indexing a handle curve.</param>
    /// <returns>The number of editable control points. 0 on failure.</returns>
    public int HandleCount(int key)
    {
      for (int i = 0; i < HandleCurves.Count; i++)
      {
        if (key == HandleCurves[i].Key)
          return HandleCurves[i].HandleCount;
      }
      // An unknown key gives 0, the same as a curve with no editable handles.
      return 0;
    }

    public int CurveCount
    {
      get { return HandleCurves.Count; }
    }

    // point_idx is specific to a curve
    public bool FindClosestHandle(RhinoViewport vp, Point3d testpoint, 
      out int curve_idx, out int point_idx)
    {
      curve_idx = -1;
      point_idx = -1;

      // We want to work in screen coordinates for "picking"
      // (the mouse provides screen coordinates so that ensures we're in a linear space)
      var w2sform = vp.GetTransform(Rhino.DocObjects.CoordinateSystem.World,
                                    Rhino.DocObjects.CoordinateSystem.Screen);

      // Depth is dropped after the screen transform, so the nearest handle is measured in pixels
      // on screen, not in world space.
      testpoint.Transform(w2sform);
      var testpoint2d = new Point2d(testpoint.X, testpoint.Y);

      int closest_curve_idx = -1;
      int closest_pt_idx = -1;
      // Start value larger than any real screen distance, so the first handle checked always wins
      // the first comparison.
      var closest_distance = 1e300;

      for (int idx_all = 0; idx_all < HandleCurves.Count; idx_all++)
      {
        var hc = HandleCurves[idx_all];

        // Assumes HandleCount does not exceed the curve's control point count; otherwise Points
        // indexing goes out of range.
        for (var idx_pt = 0; idx_pt < hc.HandleCount; idx_pt++)
        {
          var whandle = hc.Curve.Points[idx_pt].Location;
          whandle.Transform(w2sform);
          var whandle2d = new Point2d(whandle.X, whandle.Y);

          var dist = testpoint2d.DistanceTo(whandle2d);
          if (dist < closest_distance)
          {
            closest_distance = dist;
            closest_curve_idx = idx_all;
            closest_pt_idx = idx_pt;
          }
        }

        curve_idx = closest_curve_idx;
        point_idx = closest_pt_idx;
      }

      // Both stay -1 when there are no curves or every HandleCount is 0, so the result is false.
      return (curve_idx > -1 && point_idx > -1);
    }

    /// <summary>
    /// DrawCurveHandles.
    /// </summary>
    /// <param name="dp">DisplayPipeline on which to draw.</param>
    /// <param name="handles">Array of Point3d's.</param>
    /// <param name="handle_idx">Specify a particular handle to be highlighted, or -1.</param>
    public static void DrawCurveHandles(DisplayPipeline dp, Point3d[] handles, int handle_idx,
      Color feedback_color)
    {
      // The dotted polyline links the handles in array order before the points are drawn over it.
      dp.DrawDottedPolyline(handles, feedback_color, false);

      foreach (var pt in handles)
      {
        dp.DrawPoint(pt, Rhino.Display.PointStyle.ControlPoint, 3, feedback_color);
      }

      // The highlighted handle is drawn again as a round point over its normal marker; the index
      // must lie within handles.
      if (handle_idx >= 0)
        dp.DrawPoint(handles[handle_idx], Rhino.Display.PointStyle.RoundControlPoint, 3, feedback_color);
    }

  }
}
