/*
 * Runs the Leader command. GetNC collects the leader's points in a loop and lets the user change
 * the current dimension style or the text height along the way. The command then builds a Leader
 * from those points, gets its text from a semi-modal dialog with a live preview conduit
 * (interactive) or from a command-line prompt (scripted), and wraps the text if it is wider than
 * the wrap width. It adds the leader to the document, on the dimension layer when that setting is
 * on. If the first point was picked on a curve, a history record ties the arrow point to that
 * curve, and ReplayHistory later moves the leader's plane origin to the curve's updated point. If
 * the command does not finish, the dimension style that was current at the start is made current
 * again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Commands.UI;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using System.Runtime.InteropServices;
using Rhino.UI;
using Rhino.UI.Annotations;
using Rhino.UI.ViewModels;
using Rhino.Display;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.Input.Custom;
using Rhino.Input;

namespace Commands.Commands
{
  /// <summary>
  /// Implements the Leader command.
  /// </summary>
  [System.Runtime.InteropServices.Guid("78c28310-b0f7-3520-8b14-501ca7c1d32e")]
  public class TestRLeaderCommand : Rhino.Commands.Command
  {
    /// <inheritdoc />
    public override string EnglishName
    {
      get { return Rhino.UI.LOC.COMMANDNAME("Leader"); }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      return RunCommandV9(doc, mode);
    }

    /// <summary>
    /// Builds and adds one leader. Returns GetCurve's result unless the text step fails, in which
    /// case that step's result is returned instead.
    /// </summary>
    private Result RunCommandV9(RhinoDoc doc, RunMode mode)
    {
      List<Point3d> pts = new List<Point3d>();
      Plane plane = new Plane(Plane.WorldXY);
      // Remembered because the Style option inside GetCurve can change the current dimension
      // style, and that change is undone if the command ends without success.
      var untouchedDimstyleIndex = doc.DimStyles.CurrentIndex;

      var p = new GetNC();
      ObjRef first_point_ref = null;
      // GetCurve fills pts, may replace plane with the construction plane of the view the points
      // were picked in, and sets first_point_ref only when the first point was snapped onto an
      // object.
      Result rc = p.GetCurve(ref plane, ref pts, ref first_point_ref, doc, mode);

      if (rc == Result.Success)
      {
        // GetCurve reports Success only after Enter with two or more points, so this check
        // restates that rule.
        if (pts.Count > 1)
        {
          var dimstyle = doc.DimStyles.Current;
          // The current style's font is swapped for the default Rhino font when its quartet is not
          // installed, so the preview and the leader have a usable font.
          if (!(Functions.QuartetNameIsInstalled(dimstyle.Font.QuartetName)))
            dimstyle.Font = Functions.DefaultRhinoFont;

          // Created with empty text; the dialog or the script prompt supplies the text later.
          Leader leader = Leader.Create("", plane, dimstyle, pts.ToArray());
          // Has a value only if the Height option was used during point picking.
          if (p.OverrideTextHeight.HasValue)
          {
            leader.TextHeight = p.OverrideTextHeight.Value;
          }

          LeaderV9ViewModel model = new LeaderV9ViewModel(0, doc, leader, dimstyle);
          // When the points were picked in a layout's main page viewport, the preview conduit is
          // limited to page space; otherwise it draws in model space.
          ActiveSpace space = (p.ViewportType == ViewportType.PageViewMainViewport) ? ActiveSpace.PageSpace : ActiveSpace.ModelSpace;
          Result rc2 = (mode == RunMode.Scripted) ? RunScriptV9(model, doc, leader) : RunInteractiveV9(model, doc, leader, space);
          if (rc2 != Result.Success)
          {
            // Cancelled or failed text entry: restore the starting dimension style before leaving,
            // without adding anything.
            if (untouchedDimstyleIndex != doc.DimStyles.CurrentIndex)
              doc.DimStyles.SetCurrent(untouchedDimstyleIndex, true);
            return rc2;
          }

          double model_width = leader.TextModelWidth;
          // Example: text 50 units wide with a wrap width of 30 turns wrapping on and reflows the
          // text at width 30. Text narrower than the wrap width stays unwrapped.
          if (model.WrapWidth < model_width)
          {
            leader.TextIsWrapped = true;
            leader.FormatWidth = model.WrapWidth;
            leader.WrapText();
          }

          HistoryRecord history = null;
          // History is recorded only when the first point was picked on an object. Version 2 is
          // the only version ReplayHistory accepts.
          if (first_point_ref != null)
          {
            history = new HistoryRecord(this, 2);
            Guid first_point_detail = Guid.Empty;
            ObjRef detail_ref = null;
            Point3d arrow_pt = Point3d.Origin;
            double t;
            // CurveParameter gives the parameter t of the pick on the curve, and the arrow point
            // is the curve's point at t. If the object is not a curve, the arrow point stays at
            // the origin.
            Rhino.Geometry.Curve arrow_curve = first_point_ref.CurveParameter(out t);
            if (arrow_curve != null)
            {
              arrow_pt = arrow_curve.PointAt(t);
            }

            // A nonzero serial number means the pick was made through a detail view. That detail's
            // Id is stored so replay can map the world point into page space.
            uint sn = first_point_ref.SelectionViewDetailSerialNumber();
            if (sn > 0U)
            {
              var detail_rhobj = doc.Objects.Find(sn);
              first_point_detail = (detail_rhobj == null) ? Guid.Empty : detail_rhobj.Id;
            }
            detail_ref = new ObjRef(doc, first_point_detail);
            // Keys 100 and 201 are the ones ReplayHistory reads back. Each later write runs only
            // if the one before it succeeded.
            bool rc3 = history.SetPoint3dOnObject(100, first_point_ref, arrow_pt);
            if (rc3) rc3 = history.SetObjRef(200, detail_ref);
            if (rc3) rc3 = history.SetGuid(201, first_point_detail);
          }

          ObjectAttributes attributes = doc.CreateDefaultAttributes();

          // When the document uses a dedicated dimension layer, the leader goes on that layer,
          // unless its index comes back unset.
          if (UnsafeNativeMethods.RHC_RhUseDimensionLayer(doc.RuntimeSerialNumber))
          {
            var dim_layer_index = UnsafeNativeMethods.RHC_RhGetDimensionLayerIndex(doc.RuntimeSerialNumber);
            if (RhinoMath.UnsetIntIndex != dim_layer_index)
              attributes.LayerIndex = dim_layer_index;
          }
          // history is null when the first point was not on an object; the leader is then added
          // without history.
          doc.Objects.AddLeader(leader, attributes, history, false);
        }
      }

      // Point picking was cancelled or failed, so the Style option's change to the current
      // dimension style is reverted here.
      if (rc != Result.Success)
      {
        if (untouchedDimstyleIndex != doc.DimStyles.CurrentIndex)
          doc.DimStyles.SetCurrent(untouchedDimstyleIndex, true);
      }
      // Redraws in every case, so dynamic drawing and preview from the command are refreshed.
      doc.Views.Redraw();
      return rc;
    }

    /// <summary>
    /// Same flow as RunCommandV9, but it uses RLeaderViewModel, does not apply the Height override,
    /// and skips history when the first point lies on instance definition geometry.
    /// </summary>
    private Result RunCommandLegacy(RhinoDoc doc, RunMode mode)
    {
      List<Point3d> pts = new List<Point3d>();
      Plane plane = new Plane(Plane.WorldXY);
      var untouchedDimstyleIndex = doc.DimStyles.CurrentIndex;

      var p = new GetNC();
      ObjRef first_point_ref = null;
      Result rc = p.GetCurve(ref plane, ref pts, ref first_point_ref, doc, mode);

      if (rc == Result.Success)
      {
        if (pts.Count > 1)
        {
          var dimstyle = doc.DimStyles.Current;
          if (!(Functions.QuartetNameIsInstalled(dimstyle.Font.QuartetName)))
            dimstyle.Font = Functions.DefaultRhinoFont;

          Leader leader = Leader.Create("", plane, dimstyle, pts.ToArray());
          RLeaderViewModel model = new RLeaderViewModel(0, doc, leader, dimstyle);
          ActiveSpace space = (p.ViewportType == ViewportType.PageViewMainViewport) ? ActiveSpace.PageSpace : ActiveSpace.ModelSpace;
          Result rc2 = (mode == RunMode.Scripted) ? RunScript(model, doc) : RunInteractive(model, doc, leader, space);
          if (rc2 != Result.Success)
          {
            if (untouchedDimstyleIndex != doc.DimStyles.CurrentIndex)
              doc.DimStyles.SetCurrent(untouchedDimstyleIndex, true);
            return rc2;
          }

          double model_width = leader.TextModelWidth;
          if (model.WrapWidth < model_width)
          {
            leader.TextIsWrapped = true;
            leader.FormatWidth = model.WrapWidth;
            leader.WrapText();
          }

          HistoryRecord history = null;
          if (first_point_ref != null)
          {
            var idef_part = first_point_ref.InstanceDefinitionPart();
            // History is kept when the pick has no instance definition part or the picked object
            // is not instance definition geometry.
            if (idef_part == null || first_point_ref.Object().IsInstanceDefinitionGeometry == false)
            {
              history = new HistoryRecord(this, 2);
              Guid first_point_detail = Guid.Empty;
              ObjRef detail_ref = null;
              Point3d arrow_pt = Point3d.Origin;
              double t;
              Rhino.Geometry.Curve arrow_curve = first_point_ref.CurveParameter(out t);
              if (arrow_curve != null)
              {
                arrow_pt = arrow_curve.PointAt(t);
              }

              uint sn = first_point_ref.SelectionViewDetailSerialNumber();
              if (sn > 0U)
              {
                var detail_rhobj = doc.Objects.Find(sn);
                first_point_detail = (detail_rhobj == null) ? Guid.Empty : detail_rhobj.Id;
              }
              detail_ref = new ObjRef(doc, first_point_detail);
              bool rc3 = history.SetPoint3dOnObject(100, first_point_ref, arrow_pt);
              if (rc3) rc3 = history.SetObjRef(200, detail_ref);
              if (rc3) rc3 = history.SetGuid(201, first_point_detail);
            }
          }

          ObjectAttributes attributes = doc.CreateDefaultAttributes();

          if (UnsafeNativeMethods.RHC_RhUseDimensionLayer(doc.RuntimeSerialNumber))
          {
            var dim_layer_index = UnsafeNativeMethods.RHC_RhGetDimensionLayerIndex(doc.RuntimeSerialNumber);
            if (RhinoMath.UnsetIntIndex != dim_layer_index)
              attributes.LayerIndex = dim_layer_index;
          }
          doc.Objects.AddLeader(leader, attributes, history, false);
        }
      }

      if (rc != Result.Success)
      {
        if (untouchedDimstyleIndex != doc.DimStyles.CurrentIndex)
          doc.DimStyles.SetCurrent(untouchedDimstyleIndex, true);
      }
      doc.Views.Redraw();
      return rc;
    }

    /// <summary>
    /// Called when a curve the leader depends on changes. It re-reads the arrow point from key 100,
    /// maps it to page space if it was picked through a detail, and moves the leader's plane origin
    /// there.
    /// </summary>
    protected override bool ReplayHistory(ReplayHistoryData replay)
    {
      if (2 != replay.HistoryVersion)
        return false;

      Point3d first_point = Point3d.Origin;
      Guid first_point_detail = Guid.Empty;
      if (!replay.TryGetPoint3dOnObject(100, out first_point))
        return false;
      // An unset point means the stored point could not be evaluated on the changed object, so the
      // update is refused.
      if (Point3d.Unset == first_point)
        return false;
      if (!replay.TryGetGuid(201, out first_point_detail))
        return false;

      // Guid.Empty means the pick was not made through a detail. A detail that no longer exists,
      // or is not a detail view, leaves the point in world coordinates.
      if (Guid.Empty != first_point_detail)
      {
        var detail = replay.Document.Objects.Find(first_point_detail) as DetailViewObject;
        if (detail != null)
        {
          var xform = detail.WorldToPageTransform;
          first_point.Transform(xform);
        }
      }

      // Results[0] is the leader this command added. If it is no longer a leader, the replay
      // fails.
      var leader_obj = replay.Results[0].ExistingObject as LeaderObject;
      if (leader_obj == null)
        return false;
      var leader = leader_obj.Geometry as Leader;
      // The plane is changed on a local copy and then assigned back, since changing the returned
      // Plane value alone would not change the leader.
      var plane = leader.Plane;
      plane.Origin = first_point;
      leader.Plane = plane;
      replay.Results[0].UpdateToLeader(leader, null);
      return true;
    }

    
    /// <summary>
    /// Shows the semi-modal Leader dialog bound to the view model. While it is open, the conduit
    /// draws the leader in the chosen space. Returns the dialog's result.
    /// </summary>
    private static Result RunInteractiveV9(LeaderV9ViewModel model, RhinoDoc doc, Leader leader, ActiveSpace activespace)
    {

      CommandDialog dialog = new CommandDialog()
      {
        Title = Localization.LocalizeString("Leader", 539),
        Content = new LeaderV9Panel(true, false) { DataContext = model},
        DataContext = model,
        UpdateSourceOnApply = true,
        FocusDefaultButtonOnLoad = false
      };
      ((AnnotationV9Panel)dialog.Content).SizeDialogToContent(dialog);

      // The redraw on Shown makes the conduit's preview appear as soon as the dialog opens.
      dialog.Shown += (sender, e) =>
      {
        doc.Views.Redraw();
      };
      RLeaderConduit dc = new RLeaderConduit()
      {
        doc = doc,
        Enabled = true,
        LeaderGeom = leader,
        SpaceFilter = activespace
      };

      Result rc = dialog.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
      // Turns the preview off once the dialog closes, whatever its result.
      dc.Enabled = false;
      return rc;
    }


    /// <summary>
    /// Scripted text entry. One prompt is normally enough: a string or Enter ends the loop with
    /// Success, and Escape ends it with Cancel. The text goes both to the model and straight into
    /// the leader's RichText.
    /// </summary>
    private static Result RunScriptV9(LeaderV9ViewModel model, RhinoDoc doc, Leader leader)
    {
      Result rc = Result.Nothing;
      GetResult res = GetResult.NoResult;
      string text = null;

      // Each handled case forces res to Cancel so the loop stops. Any other result shows the
      // prompt again.
      while (res != GetResult.Cancel && res != GetResult.Nothing)
      {
        GetString go = new GetString();
        go.SetCommandPrompt(Localization.LocalizeString("Text string", 435));
        go.AcceptUndo(false);
        go.AcceptNothing(true);
        res = go.Get();

        switch (res)
        {
          case (GetResult.Cancel):
            rc = Result.Cancel;
            res = GetResult.Cancel;
            continue;
          case (GetResult.Nothing):
          case (GetResult.String):
            text = go.StringResult();
            RhinoApp.WriteLine(Localization.LocalizeString("Text string: {0}", 96), text);
            model.PlainText = text;
            leader.RichText = text;
            res = GetResult.Cancel;
            rc = Result.Success;
            continue;
        }
      }
      return rc;
    }

    /// <summary>
    /// Legacy dialog: resizable, with the same 327 by 594 minimum size on macOS and on other
    /// platforms. The preview is handled as in RunInteractiveV9.
    /// </summary>
    private static Result RunInteractive(RLeaderViewModel model, RhinoDoc doc, Leader leader, ActiveSpace activespace)
    {

      CommandDialog dialog = new CommandDialog
      {
        Title = Localization.LocalizeString("Leader", 539),
        MinimumSize = Rhino.Runtime.HostUtils.RunningOnOSX ? new Eto.Drawing.Size(327,594) : new Eto.Drawing.Size(327,594),
        DataContext = model,
        Content = new RLeaderPanel(true, false) { DataContext = model },
        UpdateSourceOnApply = true,
        Resizable = true,
        FocusDefaultButtonOnLoad = false
      };

      dialog.Shown += (sender, e) =>
      {
        doc.Views.Redraw();
      };
      RLeaderConduit dc = new RLeaderConduit()
      {
        doc = doc,
        Enabled = true,
        LeaderGeom = leader,
        SpaceFilter = activespace
      };

      Result rc = dialog.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
      dc.Enabled = false;
      return rc;
    }

    /// <summary>
    /// Legacy scripted entry. It reads the input with GetLiteralString and passes the text only to
    /// the view model, not directly to the leader.
    /// </summary>
    private static Result RunScript(RLeaderViewModel model, RhinoDoc doc)
    {
      Result rc = Result.Nothing;
      GetResult res = GetResult.NoResult;
      string text = null;

      while (res != GetResult.Cancel && res != GetResult.Nothing)
      {
        GetString go = new GetString();
        go.SetCommandPrompt(Localization.LocalizeString("Text string", 435));
        go.AcceptUndo(false);
        go.AcceptNothing(true);
        res = go.GetLiteralString();

        switch (res)
        {
          case (GetResult.Cancel):
            rc = Result.Cancel;
            res = GetResult.Cancel;
            continue;
          case (GetResult.Nothing):
          case (GetResult.String):
            text = go.StringResult();
            RhinoApp.WriteLine(Localization.LocalizeString("Text string: {0}", 96), text);
            // Turns the two typed characters backslash and n into a line break. Example: entering
            // A\nB gives text on two lines.
            if (!string.IsNullOrWhiteSpace(text))
              text = text.Replace("\\n", "\n");
            model.PlainText = text;
            model.TextString = text;
            res = GetResult.Cancel;
            rc = Result.Success;
            continue;
        }
      }
      return rc;
    }

    /// <summary>
    /// Preview conduit. After objects are drawn, it draws LeaderGeom in the current layer's color,
    /// or in black when no document is set.
    /// </summary>
    class RLeaderConduit : DisplayConduit
    {
      public Leader LeaderGeom { get; set; }

      public RhinoDoc doc { get; set; }

      protected override void PostDrawObjects(DrawEventArgs e)
      {
        if (LeaderGeom != null)
        {
          var col = doc == null ? System.Drawing.Color.Black : doc.Layers.CurrentLayer.Color;
          e.Display.DrawAnnotation(LeaderGeom, col);
        }
      }
    }

  }

  /// <summary>
  /// Runs the point-picking loop for the Leader command and keeps the viewport type and the
  /// optional text height for the caller to read afterwards.
  /// </summary>
  internal class GetNC
  {
    /// <summary>
    /// Set only when Enter ends picking with at least two points.
    /// </summary>
    ViewportType m_viewporttype;

    public Result GetCurve(ref Plane plane, ref List<Point3d> pts, ref ObjRef first_point_ref, RhinoDoc doc, RunMode mode)
    {
      Result rc = Result.Nothing;
      GetResult res = GetResult.NoResult;
      // Stays unset until a point is picked in a view. It then becomes that view's construction
      // plane moved to the first point, and it constrains the later points.
      Plane constrainingPlane = new Plane(Plane.Unset);

      // Read once before the loop, so a style change made through the Style option does not change
      // the number passed below.
      var leader_arrow_type = doc.DimStyles.Current.LeaderCurveType;

      while (GetResult.Cancel != res && GetResult.Nothing != res)
      {
        // A new getter is built on every pass with the current points. The int argument is 1 for
        // the polyline leader curve style and 2 for other styles.
        GetCurvePoint gp = new GetCurvePoint(doc, doc.DimStyles.Current, (DimensionStyle.LeaderCurveStyle.Polyline == leader_arrow_type) ? 1 : 2, ref pts);

        gp.DynamicDrawColor = doc.Layers.CurrentLayer.Color;

        // The first point cannot be undone or skipped with Enter; later points accept both.
        if (pts.Count == 0)
        {
          gp.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("First curve point", 533));
          gp.AcceptUndo(false);
          gp.AcceptNothing(false);

        }
        else
        {
          if (pts.Count == 1)
          {
            gp.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Next curve point", 534));
          }
          else
          {
            gp.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Next curve point. Press Enter when done", 535));
          }

          if (Plane.Unset != constrainingPlane)
          {
            gp.Constrain(constrainingPlane, false);
          }
          // Later points rubber-band from the last accepted point.
          gp.SetBasePoint(pts[pts.Count - 1], false);
          gp.AcceptUndo(true);
          gp.AcceptNothing(true);
        }

        // Interactive mode shows a plain option that opens a selector dialog. Scripted mode uses a
        // list option, so a style name can be typed.
        int style_option_index;
        if (RunMode.Interactive == mode)
          style_option_index = gp.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Style", 1547), doc.DimStyles.Current.Name);
        else
          style_option_index = gp.AddOptionList(
            Rhino.UI.Localization.LocalizeCommandOptionName("Style", 1556),
            doc.DimStyles.Select(ds => ds.Name),
            doc.DimStyles.Current.Index);

        int height_option_index = gp.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Height", 3608));

        res = gp.Get();
        if (GetResult.Option == res)
        {
          if (height_option_index == gp.OptionIndex())
          {
            // Prompt to change leader text height
            double h = 0;
            // The text height changes only when the picker reports success. Otherwise the earlier
            // override, if any, stays.
            if (TextHeightPicker.TryPick(ref h))
            {
              OverrideTextHeight = h;
            }
          }
          else if (style_option_index == gp.OptionIndex())
          {
            string name = null;
            if (RunMode.Interactive == mode)
            {
              var dlg = new DimstyleSelectorDialog(doc.DimStyles.Select(ds => ds.Name), doc.DimStyles.Current.Name);
              if (dlg.ShowModal(RhinoEtoApp.MainWindow))
              {
                name = dlg.SelectedDimstyleName;
              }
            }
            else
            {
              // Finds the style whose position in the table equals the chosen list index.
              name = doc.DimStyles
                .Select((ds, i) => new {name = ds.Name, idx = i})
                .Single(o => o.idx == gp.Option().CurrentListOptionIndex)
                .name;
            }

            if (name != null)
            {
              DimensionStyle ds = doc.DimStyles.FindName(name);
              if (ds != null)
              {
                // Changes the document's current style. The next pass of the loop reads it, and
                // RunCommandV9 restores the old one if the command does not finish.
                doc.DimStyles.SetCurrent(ds.Index, false);
              }
            }
          }
        }
        else if (GetResult.Point == res)
        {
          if (0 == pts.Count)
          {
            // Only the first point's object reference is kept, since it becomes the history
            // anchor.
            first_point_ref = gp.PointOnObject();
          }

          Point3d pt = gp.Point();
          pts.Add(pt);

          //set the constraint plane based on the first and second points
          if (Plane.Unset == constrainingPlane)
          {
            // Needs a view; if no view is given, the plane stays unset and is tried again on the
            // next point.
            var view = gp.View();
            if (view != null)
            {
              constrainingPlane = view.ActiveViewport.ConstructionPlane();
              constrainingPlane.Origin = pts[0];
            }
          }
        }
        else if (GetResult.Undo == res)  //backspace
        {
          if (0 < pts.Count())
          {
            // Undo removes the last point. Removing the only point also clears the constraint, so
            // the next first point sets a new plane.
            pts.RemoveAt(pts.Count() - 1);
            if (0 == pts.Count)
              constrainingPlane = new Plane(Plane.Unset);
          }
        }
        else if (GetResult.Nothing == res)  //Enter and return
        {
          //Return success if we have at least one segment
          if (1 < pts.Count())
          {
            // Example: Enter after two points gives Success. Enter after one point gives Failure,
            // and the loop still ends because res is Nothing.
            rc = Result.Success;
            m_viewporttype = gp.View().ActiveViewport.ViewportType;
          }
          else
          {
            rc = Result.Failure;
          }
        }
        else if (GetResult.Cancel == res) //Esc
        {
          rc = Result.Cancel;
        }
      }

      if (Result.Success == rc)
      {
        if (Plane.Unset != constrainingPlane)
        {
          // The caller's plane is replaced only on success and only if a constraint plane was set.
          // Otherwise it stays WorldXY.
          plane = constrainingPlane;
        }
      }

      return rc;
    }

    public ViewportType ViewportType { get { return m_viewporttype; } }

    /// <summary>
    /// Null unless the Height option picked a height during GetCurve.
    /// </summary>
    public double? OverrideTextHeight { get; private set; }
  }


  /// <summary>
  /// Object getter that accepts only leader objects whose geometry is a Leader and leaves every
  /// other check to the base filter.
  /// </summary>
  internal class LeaderGetObject : Rhino.Input.Custom.GetObject
  {
    public override bool CustomGeometryFilter(Rhino.DocObjects.RhinoObject rhObject, Rhino.Geometry.GeometryBase geometry, Rhino.Geometry.ComponentIndex componentIndex)
    {
      var leaderobject = rhObject as Rhino.DocObjects.LeaderObject;
      var leadergeom = geometry as Rhino.Geometry.Leader;
      if (leaderobject == null || leadergeom == null)
      {
        return false;
      }
      return base.CustomGeometryFilter(rhObject, geometry, componentIndex);
    }

  }
}
