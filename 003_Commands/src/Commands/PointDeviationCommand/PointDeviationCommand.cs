/*
 * Runs an interactive Rhino command that measures how far chosen points lie from chosen curves,
 * surfaces, SubDs or meshes. RunCommand resets a per-document view model, then GetPoints collects
 * test points into it, using ConvertSelectedGeometry to turn curves, meshes and solids into sample
 * points, and GetCurvesAndSurfaces adds the ids of the target objects. It then makes sure the
 * docked panel exists and calls TestPoints and Apply on the model. In scripted mode, command-line
 * option loops write the settings back into the model, recompute, and finish it. Points must be
 * gathered before targets, because an empty point set ends the command early.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Linq;
using static Rhino.UI.Localization;

namespace Commands.Commands.PointDeviationCommand
{
  public class PointDeviationCommand : Command
  {
    #region private routines

    /// <summary>
    /// Appends sample points for one selected object to data.InputPoints, choosing the sampling by
    /// object type; types without a case add nothing.
    /// </summary>
    private void ConvertSelectedGeometry(PointDeviationViewModel data, ObjRef obj)
    {
      var t = obj.Object().ObjectType;
      switch (t)
      {
        case ObjectType.Point:
          var rhpoint = obj.Point();
          if (rhpoint != null)
            data.InputPoints.Add(rhpoint.Location);
          break;
        // Each cloud point goes into both lists, so InputPoints also holds every cloud point,
        // while CloudInputPoints holds only those.
        case ObjectType.PointSet:
          var cloud = obj.PointCloud();
          if (cloud != null)
          {
            var count = cloud.Count;
            for (var i = 0; i < count; i++)
            {
              data.InputPoints.Add(cloud[i].Location);
              data.CloudInputPoints.Add(cloud[i].Location);
            }
          }
          break;
        case ObjectType.Mesh:
          var mesh = obj.Mesh();
          if (mesh != null)
          {
            var count = mesh.Vertices.Count;
            for (var i = 0; i < count; i++)
            {
              data.InputPoints.Add(mesh.Vertices.Point3dAt(i));
            }
          }
          break;
        // Solids are sampled through their render mesh. Any cached mesh is destroyed, a new one is
        // built with the document's analysis meshing parameters and GridMinCount set from
        // SurfaceMinPointCount, every vertex is copied, and the temporary mesh is destroyed again.
        case ObjectType.Brep:
        case ObjectType.SubD:
        case ObjectType.Extrusion:
          var rhs = obj.Object();
          if (rhs != null)
          {
            rhs.DestroyMeshes(MeshType.Render);
            var mp = data.Document.GetAnalysisMeshingParameters();
            mp.GridMinCount = data.SurfaceMinPointCount;
            rhs.CreateMeshes(MeshType.Render, mp, false);
            var meshes = rhs.GetMeshes(MeshType.Render);
            if (meshes != null && meshes.Length > 0)
            {
              var count = meshes.Length;
              for (var i = 0; i < count; i++)
              {
                var vcount = meshes[i].Vertices.Count;
                for (var j = 0; j < vcount; j++)
                {
                  data.InputPoints.Add(meshes[i].Vertices.Point3dAt(j));
                }
              }
            }
            rhs.DestroyMeshes(MeshType.Render);
          }
          break;
        case ObjectType.Curve:
          var curve = obj.Curve();
          if (curve != null)
          {
            var divisions = data.CurveDivisions;
            var dom = curve.Domain;
            var t0 = dom.Min;
            // Samples divisions + 1 evenly spaced parameters with both ends included. For example,
            // a domain of [0,10] with 4 divisions gives dt = 2.5 and parameters 0, 2.5, 5, 7.5 and
            // 10.
            var dt = (dom.Max - dom.Min)/divisions;
            for (var i = 0; i <= divisions; i++)
            {
              data.InputPoints.Add(curve.PointAt(t0 + i*dt));
            }
            // If the curve is a polyline, its vertices are added as well, so points that also fall
            // on division parameters appear twice.
            Polyline polyline;
            curve.TryGetPolyline(out polyline);
            if (polyline != null)
            {
              for (var i = 0; i < polyline.Count; i++)
              {
                data.InputPoints.Add(polyline[i]);
              }
            }
          }
          break;
      }
    }

    /// <summary>
    /// Prompts for one or more target objects and stores their ids in data.Objects, deselecting
    /// each one as it is added. Returns whether Objects is non-empty after the selection, and
    /// returns false when the model is null.
    /// </summary>
    private bool GetCurvesAndSurfaces(PointDeviationViewModel data)
    {
      if (data == null)
        return false;

      var go = new GetObject();
      go.SetCommandPrompt(LocalizeString("Select curves, surfaces, polysurfaces, SubDs, or meshes to test", 1321));
      go.AcceptNothing(false);
      go.SubObjectSelect = false;
      go.GroupSelect = true;
      go.EnablePreSelect(false, true);
      // Post-selection does not clear the current selection, so objects selected earlier stay
      // highlighted while targets are picked.
      go.DeselectAllBeforePostSelect = false;
      go.GeometryFilter = ObjectType.Curve | ObjectType.Surface | ObjectType.Brep | ObjectType.Mesh | ObjectType.SubD;
      var rc = go.GetMultiple(1, 0);
      if (rc == GetResult.Object)
      {
        var count = go.ObjectCount;
        for (var i = 0; i < count; i++)
        {
          data.Objects.Add(go.Object(i).Object().Id);
          var rhino_object = go.Object(i).Object();
          if (rhino_object != null)
            rhino_object.Select(false);
        }
      }
      data.Document?.Views.Redraw();
      return (data.Objects.Count > 0);
    }

    #region Command utilities
    /// <summary>
    /// Opens or closes the point deviation panel. Yes opens it, No closes it, and Toggle flips the
    /// state given by bVisible. Returns false if the prompt is cancelled or no known option was
    /// chosen.
    /// </summary>
    private bool RunVisibilityCommandLine(bool bVisible)
    {
      var prompt = string.Format(LocalizeString("Visible<{0}>", 438),
        bVisible ? LocalizeString("Yes", 439) : LocalizeString("No", 440));
      var go = new GetOption();
      go.SetCommandPrompt(prompt);
      var idxYes = go.AddOption(LocalizeCommandOptionName("Yes", 671));
      var idxNo = go.AddOption(LocalizeCommandOptionName("No", 672));
      var idxToggle = go.AddOption(LocalizeCommandOptionName("Toggle", 673));
      go.Get();
      if (go.CommandResult() != Rhino.Commands.Result.Success)
        return false;
      var option = go.Option();

      if (option.Index == idxYes)
        Panels.OpenPanel(PointDeviationPanel.PanelId);
      else if (option.Index == idxNo)
        Panels.ClosePanel(PointDeviationPanel.PanelId);
      else if (option.Index == idxToggle)
      {
        if (bVisible)
          Panels.ClosePanel(PointDeviationPanel.PanelId);
        else
          Panels.OpenPanel(PointDeviationPanel.PanelId);
      }
      else
      {
        return false;
      }

      return true;
    }

    /// <summary>
    /// Collects test points into the model and lets the user change the curve and surface sampling
    /// settings on the way. Returns true on an empty Enter, so the caller can finish with no
    /// points. Otherwise it returns true only if the chosen objects produced at least one point.
    /// </summary>
    private bool GetPoints(PointDeviationViewModel data)
    {
      if (data == null)
        return false;

      var go = new GetObject();
      go.SetCommandPrompt(LocalizeString("Select points or objects from which to extract points to test", 253));
      go.AcceptNothing(true);
      go.SubObjectSelect = false;
      go.GroupSelect = true;
      go.GeometryFilter = ObjectType.Point | ObjectType.PointSet | ObjectType.Curve | ObjectType.Mesh |
                          ObjectType.Brep | ObjectType.SubD | ObjectType.Grip;

      // Only objects of these types are deselected after conversion; curves, meshes and solids
      // stay selected.
      var geometry = ObjectType.Point | ObjectType.PointSet | ObjectType.Grip;
      var res = GetResult.Option;
      while (res == GetResult.Option)
      {
        // Options are rebuilt on every pass so their shown values match the model after each
        // change.
        go.ClearCommandOptions();
        var option_index0 = go.AddOption(LocalizeCommandOptionName("Visible", 444),
          Panels.IsPanelVisible(PointDeviationPanel.PanelId, true)
            ? LocalizeCommandOptionValue("Yes", 445)
            : LocalizeCommandOptionValue("No", 446));
        var divisions = new OptionInteger(data.CurveDivisions);
        var option_index1 = go.AddOptionInteger(LocalizeCommandOptionName("CurveDivisions", 2111), ref divisions);
        var minCount = new OptionInteger(data.SurfaceMinPointCount);
        var option_index2 = go.AddOptionInteger(LocalizeCommandOptionName("SurfaceMinPointCount", 3290), ref minCount);
        // Loops while the user picks options; each pick updates the model before the prompt is
        // shown again.
        res = go.GetMultiple(1, 0);
        if (res == GetResult.Option)
        {
          if (option_index0 == go.OptionIndex())
          {
            // A cancelled visibility prompt cancels the whole point selection.
            if (!RunVisibilityCommandLine(Panels.IsPanelVisible(PointDeviationPanel.PanelId, true)))
              return false;
          }
          if (option_index1 == go.OptionIndex())
          {
            data.CurveDivisions = divisions.CurrentValue;
          }
          if (option_index2 == go.OptionIndex())
          {
            data.SurfaceMinPointCount = minCount.CurrentValue;
          }
        }
      }

      // Enter with nothing selected is accepted because AcceptNothing is true.
      if (res == GetResult.Nothing)
        return true;

      if (res != GetResult.Object)
        return false;

      for (var i = 0; i < go.ObjectCount; i++)
      {
        if (go.Object(i) != null)
        {
          ConvertSelectedGeometry(data, go.Object(i));
          var rhino_object = go.Object(i).Object();
          if ((rhino_object != null) && ((geometry & rhino_object.ObjectType) != 0))
            rhino_object.Select(false);
        }
      }
      data.Document?.Views.Redraw();
      return (data.InputPoints.Count > 0);
    }
    #endregion
    #endregion

    /// <summary>Command public name.</summary>
    public override string EnglishName { get { return LOC.COMMANDNAME("PointDeviation"); } }

    /// <summary>
    /// Refers to the most recently constructed command object.
    /// </summary>
    internal static PointDeviationCommand Instance { get; private set; }

    public PointDeviationCommand()
    {
      // The panel is registered only while no instance has been created yet, so later
      // constructions do not register it again.
      if (Instance == null)
      {
        Panels.RegisterPanel(PlugIn, typeof(PointDeviationPanel), LocalizeString("Point Deviation", 1262), null, Rhino.Resources.ResourceIds.Tabs_TabPointDeviationSvg);
      }
      Instance = this;
    }

    /// <summary>
    /// Loops while the user edits the good, bad and ignore distances. After each input that is not
    /// a cancel, all three are copied into the model and UpdateValues is called, so the display
    /// follows every change. Returns the final result: Nothing on Enter or Cancel on Escape.
    /// </summary>
    private static GetResult PointDeviationCommandLine2(PointDeviationViewModel model)
    {
      var go = new GetOption();
      go.SetCommandPrompt(LocalizeString("Deviations", 220));
      go.AcceptNothing(true);
      var option_good = new OptionDouble(model.GoodDistance);
      go.AddOptionDouble(LocalizeCommandOptionName("GoodPoint", 674), ref option_good, LocalizeString("Good point", 221));
      var option_bad = new OptionDouble(model.BadDistance);
      go.AddOptionDouble(LocalizeCommandOptionName("BadPoint", 677), ref option_bad, LocalizeString("Bad point", 222));
      var option_ignore = new OptionDouble(model.IgnoreDistance);
      go.AddOptionDouble(LocalizeCommandOptionName("Ignore", 678), ref option_ignore, LocalizeString("Ignore", 223));
      var rc = GetResult.Option;
      while (rc == GetResult.Option)
      {
        rc = go.Get();
        if (rc != GetResult.Cancel)
        {
          model.GoodDistance = option_good.CurrentValue;
          model.BadDistance = option_bad.CurrentValue;
          model.IgnoreDistance = option_ignore.CurrentValue;
          model.UpdateValues();
        }
      }
      return rc;
    }

    /// <summary>
    /// Runs the main option loop, creating a new GetOption on each pass because HairScale and
    /// MakeHairPermanent are offered only while ShowHair is on. When hair is off, the unused option
    /// objects still hold the model's current values, so copying them back changes nothing.
    /// </summary>
    private static GetResult PointDeviationCommandLine(ref bool bShowDeviationOptions, PointDeviationViewModel model)
    {
      var rc = GetResult.Option;
      while (rc == GetResult.Option)
      {
        var go = new GetOption();
        go.SetCommandPrompt(LocalizeString("PointDeviation Options", 224));
        go.AcceptNothing(true);
        var option_proximity_angle = new OptionDouble(model.ProximityAngle);
        go.AddOptionDouble(LocalizeCommandOptionName("ProximityAngle", 679), ref option_proximity_angle,
          LocalizeString("Proximity angle", 225));

        var option_hair = new OptionToggle(model.ShowHair, LocalizeCommandOptionValue("No", 870), LocalizeCommandOptionValue("Yes", 871));
        go.AddOptionToggle(LocalizeCommandOptionName("DisplayHair", 680), ref option_hair);

        var option_scale = new OptionDouble(model.HairScale);
        var option_lines = new OptionToggle(model.CreateLines,
          LocalizeCommandOptionValue("No", 872),
          LocalizeCommandOptionValue("Yes", 874));
        if (model.ShowHair)
        {
          go.AddOptionDouble(
            LocalizeCommandOptionName("HairScale", 681), ref option_scale,
            LocalizeString("Hair scale", 226));

          go.AddOptionToggle(
            LocalizeCommandOptionName("MakeHairPermanent", 682),
            ref option_lines);
        }
        var deviations_index = go.AddOption(LocalizeCommandOptionName("Deviations", 685));

        rc = go.Get();
        // Choosing Deviations runs the nested loop. Cancelling there cancels this loop too; any
        // other result keeps rc at Option, so this prompt is shown again.
        if (rc == GetResult.Option && go.Option().Index == deviations_index)
        {
          bShowDeviationOptions = true;
          var deviation_rc = PointDeviationCommandLine2(model);
          if (deviation_rc == GetResult.Cancel)
            rc = deviation_rc;
        }

        if (rc != GetResult.Cancel)
        {
          model.ProximityAngle = option_proximity_angle.CurrentValue;
          model.HairScale = option_scale.CurrentValue;
          model.ShowHair = option_hair.CurrentValue;
          model.CreateLines = option_lines.CurrentValue;
          model.UpdateValues();
        }
      }
      return rc;
    }
    /// <summary>
    /// Resets the model, gathers points and then targets, and ensures the panel exists before
    /// testing. A null model gives Failure, and a cancelled or empty target selection clears the
    /// selection and returns Cancel.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      try
      {
        var model = PointDeviationViewModel.FromDocument(doc);
        if (model == null)
          return Result.Failure;

        model.Reset();
        if (!GetPoints(model))
        {
          doc.Objects.UnselectAll();
          doc.Views.Redraw();
          return Result.Cancel;
        }
        // An empty Enter in GetPoints ends the command successfully without asking for targets.
        if (model.InputPoints?.Count == 0)
          return Result.Success;
        
        if (!GetCurvesAndSurfaces(model))
        {
          doc.Objects.UnselectAll();
          doc.Views.Redraw();
          return Result.Cancel;
        }

        var dialog = PointDeviationPanel.FromDocument(doc.RuntimeSerialNumber);
        // The panel is opened either when it is not visible, or when an interactive run finds no
        // panel for this document. If the panel still cannot be found after opening, the command
        // fails.
        if ((mode == RunMode.Interactive && (null == dialog))
            || !Panels.IsPanelVisible(PointDeviationPanel.PanelId, true))
        {
          // Need to show the dialog box so we can create a model
          Panels.OpenPanel(PointDeviationPanel.PanelId);
          if (null == dialog)
            dialog = PointDeviationPanel.FromDocument(doc.RuntimeSerialNumber);
          if (null == dialog)
            return Result.Failure;
        }
        // Points are tested against the targets and applied before any scripted options are shown,
        // so results are already visible.
        model.TestPoints();
        model.Apply();
        // Arguments are passed straight through to the panel; the scripted branch later calls
        // SetMode with true, true.
        if (dialog != null)
          dialog.SetMode(false, true);

        var outcome = Result.Cancel;
        // Only scripted runs use the command-line loops. Interactive runs return Success and leave
        // further work to the panel.
        if (RunMode.Scripted == mode)
        {
          bool bShowDeviationOptions = false;
          var rc = PointDeviationCommandLine(ref bShowDeviationOptions, model);
          if (rc != GetResult.Cancel)
          {
            model.TestPoints();
            model.Apply();
            model.Finish(false, "RunCommand");
          }
          if (dialog != null)
            dialog.SetMode(true, true);

          // A scripted run succeeds only if the options loop ended with Enter; any other ending
          // leaves the outcome as Cancel.
          if (rc == GetResult.Nothing)
            outcome = Result.Success;
        }
        else
        {
          outcome = Result.Success;
        }
        return outcome;
      }
      catch (Exception)
      {
      }
      // Any exception thrown during the command is swallowed and reported as Failure.
      return Result.Failure;
    }
  }
}
