/*
 * Three hidden commands let the user pick points and add them to the document as point objects.
 * TestMPoint takes a single pick. TestMPoints uses GetPointList, a GetPoint that keeps every
 * picked point, makes each one a snap point and draws them while the cursor moves. TestMPointsB
 * gets the same result with a plain GetPoint and a DrawPointsConduit that draws the collected
 * points on top of the views. In both multi-point loops, the first result that is not a point ends
 * picking, and Enter is only accepted after the first point.
 */
using Rhino;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.UI;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.Input;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class PointCommand : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get { return "TestMPoint"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var gp = new GetPoint();
      gp.SetCommandPrompt(Localization.LocalizeString("Location of point object", 92));
      var rc = gp.Get();
      if (rc == GetResult.Point)
      {
        doc.Objects.AddPoint(gp.Point());
        doc.Views.Redraw();
      }
      // Turns the getter's outcome into the command result, so a cancelled pick reports Cancel
      // rather than Success.
      return gp.CommandResult();
    }
  }
}


namespace Commands.Commands.Developer
{
  // custom class derived from GetPoint to allow adding multiple points
  class GetPointList : GetPoint
  {
    /// <summary>
    /// Holds every pick so far; GetPoints hands out this same list, not a copy.
    /// </summary>
    readonly Point3dList m_points = new Point3dList();

    /// <summary>
    /// Registering the point as a snap point lets later picks snap onto earlier ones.
    /// </summary>
    void AddPoint(Point3d point)
    {
      m_points.Add(point);
      AddSnapPoint(point);
    }

    public Result GetPoints(out Point3dList points)
    {
      var rc = Rhino.Commands.Result.Failure;
      // Skips the redraw when Get returns; PointsCommand redraws once after the points are added.
      EnableNoRedrawOnExit(true);
      SetCommandPrompt(Localization.LocalizeString("Location of point object", 147));
      for (; ; )
      {
        var gp_rc = Get();
        // Example: pick, pick, Enter gives Nothing with rc already Success, so the loop exits with
        // Success. Escape before any pick leaves rc as Failure, so CommandResult supplies the
        // result.
        if (GetResult.Point != gp_rc)
        {
          if (rc == Rhino.Commands.Result.Success)
            break;

          rc = CommandResult();
          break;
        }
        AddPoint(Point());
        SetCommandPrompt(Localization.LocalizeString("Location of point object. Press Enter when done", 148));
        // Enabled only after a point exists, so Enter cannot finish with an empty list.
        AcceptNothing(true);
        rc = Rhino.Commands.Result.Success;
      }
      points = m_points;
      return rc;
    }

    protected override void OnDynamicDraw(GetPointDrawEventArgs e)
    {
      // Redraws all collected points on every dynamic frame, since dynamic drawing is not kept
      // between frames.
      foreach (var pt in m_points) 
        e.Display.DrawPoint(pt);
      base.OnDynamicDraw(e);
    }
  }

  [CommandStyle(Style.Hidden)]
  public class PointsCommand : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get { return "TestMPoints"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var rc = Result.Cancel;
      using (var gp = new GetPointList())
      {
        Point3dList points;
        rc = gp.GetPoints(out points);
        if (rc == Result.Success && points != null)
        {
          doc.Objects.AddPoints(points);
        }
      }
      // Runs on every outcome, clearing the temporary dynamic drawing from the views.
      doc.Views.Redraw();
      return rc;
    }
  }
}
namespace Commands.Commands.Developer
{
  /// <summary>
  /// Derive a custom display conduit to draw the entry points
  /// </summary>
  class DrawPointsConduit : Rhino.Display.DisplayConduit
  {
    /// <summary>
    /// Stays null until the first AddPoint, so Points can be null.
    /// </summary>
    private Point3dList m_points;

    public Point3dList Points
    {
      get { return m_points; }
    }

    public void AddPoint(Point3d point)
    {
      if (m_points == null)
        m_points = new Point3dList();
      if (m_points != null)
        m_points.Add(point);
    }

    /// <summary>
    /// Adding the points' box to the scene extents keeps the view from clipping them.
    /// </summary>
    protected override void CalculateBoundingBox(Rhino.Display.CalculateBoundingBoxEventArgs e)
    {
      if (m_points != null)
        e.IncludeBoundingBox(m_points.BoundingBox);
      base.CalculateBoundingBox(e);
    }

    protected override void DrawOverlay(Rhino.Display.DrawEventArgs e)
    {
      if (m_points != null)
      {
        for (var i = 0; i < m_points.Count; i++)
          e.Display.DrawPoint(m_points[i]);
      }
    }
  }
}
namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class PointsBCommand : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get { return "TestMPointsB"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // setup conduit that will be use to draw the points
      var rc = Result.Failure;
      // Enabled at once so each point shows as soon as it is picked; it stays visible until
      // disabled after the loop.
      var pc = new DrawPointsConduit { Enabled = true };      
      {
        var gp = new GetPoint();
        gp.SetCommandPrompt(Localization.LocalizeString("Location of point object", 161));
        for (; ; )
        {
          var gp_rc = gp.Get();
          if (GetResult.Point != gp_rc)
          {
            if (rc == Result.Success)
              break;

            rc = gp.CommandResult();
            break;
          }
          pc.AddPoint(gp.Point());
          gp.AddSnapPoint(gp.Point());
          gp.SetCommandPrompt(Localization.LocalizeString("Location of point object. Press Enter when done", 186));
          gp.AcceptNothing(true);
          rc = Result.Success;
        }
      }

      // Points is null only if nothing was picked, and rc is then not Success.
      if (rc == Result.Success && pc.Points != null)
      {
        for (var i = 0; i < pc.Points.Count; i++)
          doc.Objects.AddPoint(pc.Points[i]);
      }

      // Disabling before the redraw removes the temporary overlay, leaving only the added document
      // points.
      pc.Enabled = false;
      doc.Views.Redraw();
      return rc;
    }
  }
}
