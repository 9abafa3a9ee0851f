/*
 * Implements the chamfer variant of the surface fillet command. The user picks two faces and sets
 * two chamfer distances, and the base class's preview loop calls CreateFillets to build the
 * chamfer between the faces. The distances live in _radius0 and _radius1 and are kept in step with
 * ChamferSrfViewModel in both directions: the Radius0/Radius1 setters push values to the view
 * model, and ViewModel_RecalcNeeded pulls them back before recomputing. The distances are also
 * written to app settings, to the document string table and to history records, so history replay
 * can rebuild the chamfer.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
namespace Commands.Commands.SurfaceFillets
{
  [System.Runtime.InteropServices.Guid("BDA28FE8-7174-49E0-8441-FE6496860E13")]
  public class ChamferSrfCommand : SurfaceFilletCommandBase
  {
    double _radius0;
    double _radius1;
    /// <summary>
    /// Join and fit tolerance; RunCommand and ReplayHistory both overwrite it with the document's
    /// absolute tolerance before any geometry is built.
    /// </summary>
    double _tol = 0.001;
    int _distancesOption = -1;

    public ChamferSrfCommand()
    {
    }

    public override string EnglishName => LOC.COMMANDNAME("ChamferSrf");

    protected override bool CreateFillets(List<Brep> resBreps0, List<Brep> resBreps1, List<Brep> Fillets)
    {
      // The chamfer settings take the two distances, the tolerance, the trim flag and the extend
      // option; tangent continuation is set separately on the next line.
      Brep.FilletSurfaceSettings settings = Brep.FilletSurfaceSettings.CreateChamferSettings(_radius0, _radius1, _tol, _bTrim, ExtendOn);
      settings.ContinueAcrossTangentFaces = ContinueOn;
      bool rc = Brep.CreateFilletSurface(_face0, _face0SelPt, _face1, _face1SelPt, settings, out var results);
      if (rc)
      {
        resBreps0.AddRange(results.OutBreps0);
        resBreps1.AddRange(results.OutBreps1);
        // When continuing across tangent faces, the fillet pieces are joined within _tol into as
        // few breps as possible; otherwise they are passed on unjoined.
        if (ContinueOn)
        {
          Fillets.AddRange(Brep.JoinBreps(results.Fillets, _tol));
          return rc;
        }
        Fillets.AddRange(results.Fillets);
      }
      return rc;
    }

    protected override void SetHistoryInfo(HistoryRecord history, List<Guid> creation_order_ids)
    {
      base.SetHistoryInfo(history, creation_order_ids);
      // Keys 101 and 102 must match the ones read back in GetHistoryInfo; the base call records
      // its own data first.
      history.SetDouble(101, _radius0);
      history.SetDouble(102, _radius1);
    }

    protected override bool GetHistoryInfo(ReplayHistoryData historyData, out Guid[] creation_order_ids)
    {
      if (!base.GetHistoryInfo(historyData, out creation_order_ids))
      {
        return false;
      }
      // A record that lacks either distance makes the whole read fail.
      if (!historyData.TryGetDouble(101, out _radius0))
      {
        return false;
      }
      if (!historyData.TryGetDouble(102, out _radius1))
      {
        return false;
      }

      return true;
    }

    protected override bool ReplayHistory(ReplayHistoryData historyData)
    {
      RhinoDoc doc = historyData.Document;
      // The tolerance is taken from the replaying document before the base replay builds geometry.
      _tol = doc.ModelAbsoluteTolerance;
      return base.ReplayHistory(historyData);
    }

    protected override void GetSettings()
    {
      base.GetSettings();
      // Both distances default to 1 when no saved setting exists.
      _radius0 = Settings.GetDouble("Radius0", 1);
      _radius1 = Settings.GetDouble("Radius1", 1);
    }

    protected override void SaveStringSettings(Rhino.FileIO.File3dmStringTable t)
    {
      base.SaveStringSettings(t);
      // The values are stored as text through ToString, which formats numbers in the current
      // culture.
      t.SetString("Radius0", _radius0.ToString());
      t.SetString("Radius1", _radius1.ToString());
    }

    protected override void SaveSettings()
    {
      base.SaveSettings();
      Settings.SetDouble("Radius0", _radius0);
      Settings.SetDouble("Radius1", _radius1);
    }

    protected override SurfaceFilletForm CreateForm(SurfaceFilletViewModel viewModel)
    {
      // Any other view model type yields no form (null).
      if (viewModel is ChamferSrfViewModel vm)
      {
        return new ChamferSrfForm(vm);
      }
      return null;
    }

    protected override SurfaceFilletViewModel CreateViewModel() => new ChamferSrfViewModel(_radius0, _radius1, _dInnerSlider, _dTanSlider, _nBlendType, _nBlendDegree, _nRailDegree, _bTrim, _bJoin, ExtendOn, _bContinueAcrossFaces, _bZebraMode, FilletIsInitialized);

    protected double Radius0
    {
      get => _radius0;
      set
      {
        // Pushing the value into the view model keeps an open form's controls in step with
        // command-line edits; without a view model only the field changes.
        if (_viewModel is ChamferSrfViewModel vm)
          vm.Radius0 = value;
        _radius0 = value;
      }
    }

    protected double Radius1
    {
      get => _radius1;
      set
      {
        if (_viewModel is ChamferSrfViewModel vm)
          vm.Radius1 = value;
        _radius1 = value;
      }
    }

    public override string GetFilletFailureMessage()
    {
      return Localization.LocalizeString("Chamfer failed at the current radii.", 2978);
    }

    protected override bool ProcessOptions(GetBaseClass go)
    {
      // Options the base class handles end processing here.
      if (base.ProcessOptions(go))
        return true;

      GetResult res = go.Result();
      bool opt_changed = false;
      // Choosing an option the base left unhandled prompts for the first distance, while a number
      // typed at the prompt is taken as the first distance directly.
      if (res == GetResult.Option)
      {
        double dist;
        if (RhinoGet.GetDistance(
            Localization.LocalizeString("First chamfer distance", 2979),
            Radius0, out dist) != Result.Success)
        {
          return false;
        }
        Radius0 = dist;
      }
      else if (res == GetResult.Number)
      {
        double d = go.Number();
        Radius0 = d;
      }

      // Both routes then ask for the second distance, offering the current first distance as the
      // default; a cancelled prompt returns false and leaves Radius0 at its new value.
      if (res == GetResult.Option || res == GetResult.Number)
      {
        double d;
        if (RhinoGet.GetDistance(
            Localization.LocalizeString("Second chamfer distance", 2980),
            Radius0, out d) != Result.Success)
        {
          return false;
        }
        Radius1 = d;
        opt_changed = true;
      }
      return opt_changed;
    }

    protected override void AddOptions(RhinoDoc doc, GetBaseClass go, RunMode mode)
    {
      // The blend type is forced to 3 each time the options are built.
      _nBlendType = 3;
      // The option value shows both distances in document format, e.g. "1,2" for distances 1 and
      // 2.
      string str = doc.FormatNumber(Radius0) + "," + doc.FormatNumber(Radius1);
      _distancesOption = go.AddOption(Localization.LocalizeString("Distances", 2981), str);
      base.AddOptions(doc, go, mode);
    }

    protected override void SetPreviewCommandPrompt(GetBaseClass go)
    {
      // While a form is open, the command line only waits for Enter, and the form holds the other
      // controls.
      if (_viewModel != null)
      {
        go.SetCommandPrompt(Localization.LocalizeString("Press Enter to accept", 2517));
      }
      else
      {
        base.SetPreviewCommandPrompt(go);
      }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Settings are loaded first so that the options and view model start from the saved
      // distances.
      GetSettings();
      ResetAll();
      _doc = doc;
      _tol = doc.ModelAbsoluteTolerance;

      CreateOptions();

      doc.Objects.UnselectAll();
      doc.Views.Redraw();

      Result res;
      GetObject go = new GetObject();
      go.ClearObjects();
      go.DisablePreSelect();
      // Picks are made one at a time with pre-selection off, and AcceptNumber lets a typed number
      // be returned at the pick prompt.
      go.OneByOnePostSelect = true;
      go.AcceptNumber(true, true);

      res = GetSurface(Localization.LocalizeString("Select first surface to chamfer", 2982), doc, go, mode, out _face0Ref, out _face0, out _face0SelPt, out _surfObjref0, out _surfAttributes0);
      // On a failed or cancelled pick, the state is reset and the current settings are saved
      // before returning.
      if (res != Result.Success)
      {
        ResetAll();
        SaveSettings();
        return res;
      }

      go.ClearObjects();
      // Keeps the first face selected while the second is picked.
      go.DeselectAllBeforePostSelect = false;
      res = GetSurface(Localization.LocalizeString("Select second surface to chamfer", 2983), doc, go, mode, out _face1Ref, out _face1, out _face1SelPt, out _surfObjref1, out _surfAttributes1);
      if (res != Result.Success)
      {
        ResetAll();
        SaveSettings();
        return res;
      }

      GetOption gp = new GetOption();

      // With both faces set, the preview loop can build and show the chamfer.
      return RunCommandPreview(doc, mode, gp, false);
    }

    protected override void ViewModel_RecalcNeeded(object sender, EventArgs e)
    {
      if ((sender is ChamferSrfViewModel vm))
      {
        _radius0 = vm.Radius0;
        _radius1 = vm.Radius1;
      }

      base.ViewModel_RecalcNeeded(sender, e);
    }
  }
}
