/*
 * Lets the user pick point clouds that carry per-point values, previews them recolored by a
 * value-to-color ramp with an optional legend while a semi-modal dialog edits a shared model, and
 * then writes the colors into the document. The command fills the model with the picked ids and
 * the stored settings, turns the conduit on, and runs the dialog. The conduit reads that same
 * model on every redraw, so dialog edits show up live. Settings are stored whatever the dialog
 * returns, but colors are applied only on success.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.PointCloudAnalysis
{
  /// <summary>
  /// Command to analyze point clouds with value data and color them using a color ramp.
  /// </summary>
  [CommandStyle(Style.ScriptRunner)]
  public class PointCloudAnalysisCommand : Command
  {
    public override string EnglishName => "TestPointCloudAnalysis";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var getObj = new GetObject();
      getObj.SetCommandPrompt("Select point clouds with value data for analysis");
      getObj.GeometryFilter = ObjectType.PointSet;
      // Rejects clouds without value data or with no points, so every id given to the model has
      // values to ramp.
      getObj.SetCustomGeometryFilter((rhObj, geom, ci) =>
      {
        var pc = geom as PointCloud;
        return pc != null && pc.ContainsPointValues && pc.Count > 0;
      });
      // At least one object is required; zero as the maximum means there is no upper limit.
      getObj.GetMultiple(1, 0);
      if (getObj.CommandResult() != Result.Success)
      {
        return getObj.CommandResult();
      }

      var ids = new List<Guid>();
      for (int i = 0; i < getObj.ObjectCount; i++)
      {
        // Objects that cannot be resolved are skipped, so the id list can be shorter than the
        // picked count.
        var rhObj = getObj.Object(i).Object();
        if (rhObj != null)
        {
          ids.Add(rhObj.Id);
        }
      }

      var model = new PointCloudAnalysisModel(doc.RuntimeSerialNumber);
      model.SetObjects(ids);
      LoadSettings(model);

      doc.Objects.UnselectAll();

      var conduit = new PointCloudAnalysisConduit(model) { Enabled = true };
      doc.Views.Redraw();
      Result result;
      // The finally block turns the conduit off even if the dialog throws, so the preview never
      // stays hooked into the views after the command ends.
      try
      {
        using var dialog = new PointCloudAnalysisDialog(model);
        result = dialog.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
      }
      finally
      {
        conduit.Enabled = false;
      }

      // Saved on cancel too, so the next run starts from the last dialog state.
      SaveSettings(model);

      if (result == Result.Success)
      {
        int applied = model.ApplyColors(doc);
        RhinoApp.WriteLine("Applied analysis colors to {0} point cloud(s).", applied);
      }
      // Redraws after the conduit is off, so views show the stored colors again, or the newly
      // applied ones.
      doc.Views.Redraw();
      return result;
    }

    private void LoadSettings(PointCloudAnalysisModel model)
    {
      int rampVal = Settings.GetInteger("Ramp", 0);
      // A stored integer that is not a ramp value is ignored, and the model keeps its own default
      // ramp.
      if (Enum.IsDefined(typeof(PointValueColorRampType), rampVal))
      {
        model.Ramp = (PointValueColorRampType)rampVal;
      }

      model.Steps = Settings.GetInteger("Steps", 0);
      model.Shift = Settings.GetDouble("Shift", 0.0);
      model.PointSize = Settings.GetInteger("PointSize", 3);
      model.Invert = Settings.GetBool("Invert", false);
      model.ShowLegend = Settings.GetBool("ShowLegend", false);
      model.HideOutOfRange = Settings.GetBool("HideOutOfRange", false);
      model.SetPointColors = Settings.GetBool("SetPointColors", true);
      model.RemoveHiddenOnApply = Settings.GetBool("RemoveHiddenOnApply", false);
    }

    private void SaveSettings(PointCloudAnalysisModel model)
    {
      Settings.SetInteger("Ramp", (int)model.Ramp);
      Settings.SetInteger("Steps", model.Steps);
      Settings.SetDouble("Shift", model.Shift);
      Settings.SetInteger("PointSize", model.PointSize);
      Settings.SetBool("Invert", model.Invert);
      Settings.SetBool("ShowLegend", model.ShowLegend);
      Settings.SetBool("HideOutOfRange", model.HideOutOfRange);
      Settings.SetBool("SetPointColors", model.SetPointColors);
      Settings.SetBool("RemoveHiddenOnApply", model.RemoveHiddenOnApply);
    }
  }

  /// <summary>
  /// Display conduit that renders the analyzed clouds with their color ramped colors
  /// and draws a color legend overlay in the active viewport.
  /// </summary>
  internal class PointCloudAnalysisConduit : DisplayConduit
  {
    private readonly PointCloudAnalysisModel m_model;

    private const int BarWidth = 18;
    private const int BarHeight = 200;
    private const int MarginRight = 16;
    private const int MarginTop = 60;
    private const int LabelGap = 24;
    private const int TickCount = 5;

    public PointCloudAnalysisConduit(PointCloudAnalysisModel model)
    {
      m_model = model;
    }

    protected override void PreDrawObject(DrawObjectEventArgs e)
    {
      if (!(e.RhinoObject is PointCloudObject pco))
      {
        return;
      }
      if (!m_model.ContainsObject(pco.Id))
      {
        return;
      }
      var colored = m_model.GetColoredCloud(pco);
      // With no colored copy, the cloud falls back to its normal drawing.
      if (colored == null)
      {
        return;
      }
      e.Display.DrawPointCloud(colored, m_model.PointSize);
      // Suppresses the normal draw so the cloud is not drawn twice, once plain and once colored.
      e.DrawObject = false;
    }

    protected override void DrawForeground(DrawEventArgs e)
    {
      if (!m_model.ShowLegend)
      {
        return;
      }
      var vp = e.Viewport;
      var size = vp.Size;
      // A viewport with no area gets no legend.
      if (size.Width <= 0 || size.Height <= 0)
      {
        return;
      }

      // Anchors the bar to the right edge: at width 800 it starts at x = 800 - 16 - 18 = 766.
      int x = size.Width - MarginRight - BarWidth;
      int y = MarginTop;
      var textColor = System.Drawing.Color.White;

      // Draw bar as discrete strips so the gradient mirrors the ramp at the right granularity
      for (int i = 0; i < BarHeight; i++)
      {
        // Row 0 gets t = 1 and row 199 gets t = 0, so the high end of the ramp sits at the top.
        double t = 1.0 - (i / (double)(BarHeight - 1));
        var c = PointValueColorRamp.ColorAt(m_model.Ramp, t, m_model.Invert, m_model.Steps);
        e.Display.Draw2dRectangle(new System.Drawing.Rectangle(x, y + i, BarWidth, 1), c, 0, c);
      }

      // Border around the bar
      e.Display.Draw2dRectangle(new System.Drawing.Rectangle(x, y, BarWidth, BarHeight), textColor, 1, System.Drawing.Color.Empty);

      // Tick labels at evenly spaced positions from max (top) to min (bottom)
      var range = m_model.LegendRange;
      for (int i = 0; i < TickCount; i++)
      {
        // With five ticks, t is 0, 0.25, 0.5, 0.75 and 1, giving tickY of 60, 110, 160, 210 and
        // 260, top to bottom.
        double t = i / (double)(TickCount - 1);
        // Uses 1 - t so the top tick shows the range maximum and the bottom tick the minimum,
        // matching the bar.
        double value = range.ParameterAt(1.0 - t);
        int tickY = y + (int)(t * BarHeight);
        var pos = new Point2d(x - LabelGap, tickY);
        // Labels show at most three decimals and are centered on a point 24 pixels left of the
        // bar.
        e.Display.Draw2dText(value.ToString("0.###"), textColor, pos, true, 12);
      }
    }
  }
}
