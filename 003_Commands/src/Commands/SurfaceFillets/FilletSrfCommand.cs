/*
 * Builds fillet surfaces in Rhino between two picked faces, or between a face and a rail curve, on
 * top of a shared surface-fillet command base. RunCommand loads saved settings, resets state,
 * captures the model tolerance and builds options. It then picks the inputs and hands off to
 * RunCommandPreview. CreateFillets turns the stored faces, pick points, blend settings and radius
 * into fillet breps. The radius lives in _radius, is kept in step with the dialog's view model,
 * and is persisted through settings and history slot 101. The curve variant adds rail curve state
 * stored from history slot 201 onward, and its view model and form switch off the extend and
 * continue choices.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.SurfaceFillets
{
  [System.Runtime.InteropServices.Guid("BE136E73-82F9-428C-9B82-76CD913496ED")]
  public class FilletSrfCommand : SurfaceFilletCommandBase
  {
    /// <summary>
    /// Fillet radius. It is filled from saved settings, typed numbers, the Radius option, the
    /// dialog or history replay, and CreateFillets produces nothing unless it is above zero.
    /// </summary>
    protected double _radius;
    protected OptionDouble _radiusOption;
    /// <summary>
    /// Index returned by AddOptionDouble, used by ProcessOptions to recognise a Radius option pick.
    /// </summary>
    protected int _radiusOptIndex;

    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("FilletSrf");

    /// <summary>
    /// Base history fields are written first, then the radius in slot 101, which GetHistoryInfo
    /// reads back from the same slot.
    /// </summary>
    protected override void SetHistoryInfo(HistoryRecord history, List<Guid> creation_order_ids)
    {
      base.SetHistoryInfo(history, creation_order_ids);
      history.SetDouble(101, _radius);
    }

    protected override bool GetHistoryInfo(ReplayHistoryData historyData, out Guid[] creation_order_ids)
    {
      if (!base.GetHistoryInfo(historyData, out creation_order_ids))
        return false;
      // Writes straight to the field rather than through Radius, so no view model is touched
      // during replay.
      if (!historyData.TryGetDouble(101, out _radius))
        return false;
      return true;
    }

    protected override bool ReplayHistory(ReplayHistoryData historyData)
    {
      var doc = historyData.Document;
      // Tolerance comes from the replaying document before the base replay, because CreateFillets
      // uses _tol both for the fillet settings and for joining.
      _tol = doc.ModelAbsoluteTolerance;
      return base.ReplayHistory(historyData);
    }

    protected override bool NeedsFinalRecalc() => false;

    /// <summary>
    /// Works only when the radius is positive. Blend types 0 and 2 accept any degree, while type 1
    /// needs degree 3 to 5; for example type 1 with degree 2 returns false without building
    /// settings. Results are appended to the caller's lists, keeping only valid breps.
    /// </summary>
    protected override bool CreateFillets(List<Brep> resBreps0, List<Brep> resBreps1, List<Brep> Fillets)
    {
      var rc = false;
      if (_radius > 0.0)
      {
        if (_nBlendType == 0 || _nBlendType == 2 || (_nBlendDegree >= 3 && _nBlendDegree <= 5))
        {
          Brep.FilletSurfaceSettings settings = null;
          switch (_nBlendType)
          {
            case 0:
              settings = Brep.FilletSurfaceSettings.CreateRationalArcSettings(_radius, _tol, _bTrim, ExtendOn);
              settings.ContinueAcrossTangentFaces = ContinueOn;
              break;
            case 1: //historical Fillet
              settings = Brep.FilletSurfaceSettings.CreateNonRationalSettings(_radius, _tol, _nBlendDegree, _dTanSlider, _dInnerSlider, _bTrim, ExtendOn);
              settings.ContinueAcrossTangentFaces = ContinueOn;
              break;
            case 2: // G2Blend
              settings = Brep.FilletSurfaceSettings.CreateG2BlendSettings(_radius, _tol, _bTrim, ExtendOn);
              // Any blend type other than 0, 1 or 2 returns false before CreateFilletSurface is
              // called.
              settings.ContinueAcrossTangentFaces = false; //continueAcrossTangentFaces doesn't do anything for G2 blends so set false
              break;
            default:
              return false;
          }
          // Each face is paired with the point where it was picked, which selects the side and
          // region of the fillet.
          rc = Brep.CreateFilletSurface(_face0, _face0SelPt, _face1, _face1SelPt, settings, out var res);
          if (rc)
          {
            if (res.OutBreps0 != null)
              resBreps0.AddRange(res.OutBreps0.Where(f => f.IsValid));
            if (res.OutBreps1 != null)
              resBreps1.AddRange(res.OutBreps1.Where(f => f.IsValid));
            if (ContinueOn)
            {
              // Fillet pieces are joined with a tolerance of 1.8 times _tol, e.g. 0.0018 when _tol
              // is 0.001.
              var joinedFillets = Brep.JoinBreps(res.Fillets, _tol * 1.8);
              if (joinedFillets != null)
                Fillets.AddRange(joinedFillets.Where(f => f.IsValid));
            }
            else
            {
              if (res.Fillets != null)
                Fillets.AddRange(res.Fillets.Where(f => f.IsValid));
            }

          }
        }
      }
      return rc;
    }

    protected override void GetSettings()
    {
      base.GetSettings();
      // Defaults to 1.0 when no radius has been saved yet.
      _radius = Settings.GetDouble("Radius", 1.0);
    }

    protected override void SaveSettings()
    {
      base.SaveSettings();
      Settings.SetDouble("Radius", _radius);
    }

    protected override void SaveStringSettings(Rhino.FileIO.File3dmStringTable t)
    {
      base.SaveStringSettings(t);
      t.SetString("Radius", _radius.ToString());
    }

    /// <summary>
    /// Returns null unless the view model is a FilletSrfViewModel.
    /// </summary>
    protected override SurfaceFilletForm CreateForm(SurfaceFilletViewModel viewModel)
    {
      if(viewModel is FilletSrfViewModel)
        return new FilletSrfForm(viewModel as FilletSrfViewModel);
      return null;
    }

    protected override SurfaceFilletViewModel CreateViewModel()
    {
      return new FilletSrfViewModel(_radius, _dInnerSlider, _dTanSlider, _nBlendType, 
        _nBlendDegree, _nRailDegree, _bTrim, _bJoin, ExtendOn, _bContinueAcrossFaces, _bZebraMode, FilletIsInitialized);
    }

    /// <summary>
    /// Use this setter instead of _radius whenever a dialog may be open: it also pushes the value
    /// into a FilletSrfViewModel so the dialog and the command agree.
    /// </summary>
    protected double Radius { get { return _radius; }
      set
      {
        if(_viewModel != null && _viewModel is FilletSrfViewModel)
        {
          var viewModel = _viewModel as FilletSrfViewModel;
          viewModel.Radius = value;
        }
        _radius = value;
      }
    }

    public override string GetFilletFailureMessage()
    {
      return Localization.LocalizeString("Fillet failed at the current radius.", 2519);
    }

    /// <returns>True if the option has been processed</returns>
    protected override bool ProcessOptions(GetBaseClass go)
    {
      if (base.ProcessOptions(go))
        return true;

      var result = go.Result();
      if (result == GetResult.Number)
      {
        if (go.Number() <= 0)
        {
          RhinoApp.WriteLine(Localization.LocalizeString("Radius must be greater than zero.", 2269));
          return true;
        }
        _radiusOption.CurrentValue = go.Number();
        Radius = go.Number();
        return true;
      }
      if (result == GetResult.Option && go.Option().Index == _radiusOptIndex)
      {
        if (_radiusOption.CurrentValue <= 0)
        {
          RhinoApp.WriteLine(Localization.LocalizeString("Radius must be greater than zero.", 2270));
          _radiusOption.CurrentValue = Radius;
          return true;
        }
        Radius = _radiusOption.CurrentValue;
        return true;
      }
      return false;
    }

    protected override void CreateOptions()
    {
      base.CreateOptions();
      // Lower bound 0 and no upper bound.
      _radiusOption = new OptionDouble(_radius, 0, RhinoMath.UnsetValue);
    }

    protected override void AddOptions(RhinoDoc doc, GetBaseClass go, RunMode mode)
    {
      // Refreshed from _radius each time, since the radius may have changed through the dialog or
      // a typed number since the option was created.
      _radiusOption.CurrentValue = _radius;
      _radiusOptIndex = go.AddOptionDouble(Localization.LocalizeCommandOptionName("Radius", 2276), ref _radiusOption);
      base.AddOptions(doc, go, mode);
    }

    protected override void SetPreviewCommandPrompt(GetBaseClass go)
    {
      if (_viewModel != null)
        go.SetCommandPrompt(Localization.LocalizeString("Press Enter to accept", 2517));
      else
        base.SetPreviewCommandPrompt(go);
    }

    /// <summary>
    /// Order matters: settings and reset come before the tolerance and options are set up, and any
    /// failed pick resets state and saves settings before returning the pick's result.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      GetSettings();
      ResetAll();

      _doc = doc;
      _tol = doc.ModelAbsoluteTolerance;
      CreateOptions();

      doc.Objects.UnselectAll();
      doc.Views.Redraw();

      var rc = Result.Nothing;
      var gs = new GetObject();
      gs.ClearObjects();
      gs.DisablePreSelect();
      gs.OneByOnePostSelect = true;
      // Lets a number be entered at the selection prompt instead of an object.
      gs.AcceptNumber(true, true);

      rc = GetSurface(Localization.LocalizeString("Select first surface to fillet", 2274), doc, gs, mode, out _face0Ref, out _face0, out _face0SelPt, out _surfObjref0, out _surfAttributes0);
      if (rc != Result.Success)
      {
        ResetAll();
        SaveSettings();
        return rc;
      }

      gs.ClearObjects();
      // Keeps the first picked surface selected while the second is chosen.
      gs.DeselectAllBeforePostSelect = false;
      rc = GetSurface(Localization.LocalizeString("Select second surface to fillet", 2275), doc, gs, mode, out _face1Ref, out _face1, out _face1SelPt, out _surfObjref1, out _surfAttributes1);
      if (rc != Result.Success)
      {
        ResetAll();
        SaveSettings();
        return rc;
      }

      var go = new GetOption();
      return RunCommandPreview(doc, mode, go, false);
    }


    /// <summary>
    /// Default tolerance, replaced by the document's model absolute tolerance in RunCommand and
    /// ReplayHistory.
    /// </summary>
    protected double _tol = 0.001;

    /// <summary>
    /// Copies the dialog radius into _radius before the base recalculation, so the new fillets use
    /// it.
    /// </summary>
    protected override void ViewModel_RecalcNeeded(object sender, EventArgs e)
    {
      var viewModel = sender as FilletSrfViewModel;
      if(viewModel != null)
      {
        _radius = viewModel.Radius;
      }
      base.ViewModel_RecalcNeeded(sender, e);
    }
  }

  /// <summary>
  /// View model for the surface-to-curve dialog, passing false for the extend flag.
  /// </summary>
  class FilletSrfCrvViewModel : FilletSrfViewModel
  {
    public FilletSrfCrvViewModel(double radius, double innerSlider, double tanSlider, int nBlendType, int nDegree, int nRailDegree, bool bTrim, bool bJoin,
      bool bContinueAcrossFaces, bool bZebra, FilletInitializedCheckFunction filletInitializedCheckFunction)
      : base(radius, innerSlider, tanSlider, nBlendType, nDegree, nRailDegree, bTrim, bJoin, false, bContinueAcrossFaces, bZebra, filletInitializedCheckFunction)
    {
      
    }
  }

  /// <summary>
  /// Dialog for the surface-to-curve command, with extend and continue controls turned off.
  /// </summary>
  class FilletSrfCrvForm : FilletSrfForm
  {
    public FilletSrfCrvForm(FilletSrfCrvViewModel viewModel) : base(viewModel)
    {
      base.Title = Localization.LocalizeString("Fillet Surface to Curve", 3405);
    }

    protected override bool AllowExtend => false;

    protected override bool AllowContinue => false;
  }

  [System.Runtime.InteropServices.Guid("CCC5C7F7-E53E-4471-9621-C88F02A08B05")]
  public class FilletSrfCrvCommand : FilletSrfCommand
  {
    /// <summary>
    /// Rail the fillet runs to, possibly joined from several picked curves.
    /// </summary>
    internal Curve _railCurve;
    /// <summary>
    /// Parameter on _railCurve near the rail pick, or unset after ResetAll.
    /// </summary>
    internal double _railSelPt;
    /// <summary>
    /// Object references of the picked rail curves, recorded in history so edits to them can
    /// trigger replay.
    /// </summary>
    internal ObjRef[] _railCurveObjRefs;

    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("FilletSrfCrv");

    /// <summary>
    /// Adds the rail to the object table and records its id and pick parameter as strings, only
    /// when a rail exists.
    /// </summary>
    protected override void SaveInputGeometry(Rhino.FileIO.File3dmObjectTable t, Rhino.FileIO.File3dmStringTable s, ObjectAttributes inp)
    {
      base.SaveInputGeometry(t, s, inp);
      if (_railCurve != null)
      {
        Guid railId = t.AddCurve(_railCurve, inp);
        s.SetString("CurveId", railId.ToString());
        s.SetString("RailSelPt", _railSelPt.ToString());
      }
    }

    protected override bool AllowExtend => false;

    protected override bool AllowContinue => false;

    /// <summary>
    /// Layout after the base fields: slot 201 holds the rail count, then one ObjRef per slot, then
    /// the parameter. With two curves: 201 = 2, 202 and 203 the refs, 204 the parameter.
    /// </summary>
    protected override void SetHistoryInfo(HistoryRecord history, List<Guid> creation_order_ids)
    {
      base.SetHistoryInfo(history, creation_order_ids);
      var startIndex = 201;
      history.SetInt(startIndex++, _railCurveObjRefs.Length);
      for (int i = 0; i < _railCurveObjRefs.Length; i++)
      {
        history.SetObjRef(startIndex++, _railCurveObjRefs[i]);
      }
      history.SetDouble(startIndex, _railSelPt);
    }

    protected override bool GetHistoryInfo(ReplayHistoryData historyData, out Guid[] creation_order_ids)
    {
      if (!base.GetHistoryInfo(historyData, out creation_order_ids))
        return false;

      // Older history versions hold a single rail ObjRef in slot 201, and the parameter comes from
      // where that reference was picked.
      if (historyData.HistoryVersion <= 20250526)
      {
        _railCurveObjRefs = new ObjRef[1];
        _railCurveObjRefs[0] = historyData.GetRhinoObjRef(201);
        if (_railCurveObjRefs[0] == null)
          return false;
        _railCurve = _railCurveObjRefs[0].CurveParameter(out _railSelPt);
        if (_railCurve == null)
          return false;
      }
      else
      {
        int startIndex = 201;
        if (!historyData.TryGetInt(startIndex++, out int railCurveCount)) 
          return false;
        _railCurveObjRefs = new ObjRef[railCurveCount];
        for (var i = 0; i < railCurveCount; ++i)
          _railCurveObjRefs[i] = historyData.GetRhinoObjRef(startIndex++);

        // Fails on a zero count or any reference that cannot be resolved.
        if (!_railCurveObjRefs.Any() || _railCurveObjRefs.Any(o => o is null))
          return false;

        historyData.TryGetDouble(startIndex, out _railSelPt);
        var railCurves = _railCurveObjRefs.Select(o => o.Curve()).Where(c => c != null).ToArray();
        if (!railCurves.Any())
          return false;
        // The stored parameter belongs to the first rail curve, so it is turned into a point
        // before joining and then projected onto the joined rail to get a parameter on that curve.
        var railCurveSelPoint = railCurves[0].PointAt(_railSelPt);
        var joinedCrvs = Curve.JoinCurves(railCurves, _tol);

        // Replay needs the rails to join into exactly one curve.
        if (joinedCrvs.Length != 1)
          return false;
        _railCurve = joinedCrvs[0];

        if (!_railCurve.ClosestPoint(railCurveSelPoint, out _railSelPt))
          return false;
      }

      return true;
    }

    /// <summary>
    /// Same guards as the two-face version, but tangent-face continuation is never set. Only the
    /// surface side has trimmed results, so resBreps1 is left empty after the clears, and fillet
    /// pieces are always joined at 1.8 times _tol.
    /// </summary>
    protected override bool CreateFillets(List<Brep> resBreps0, List<Brep> resBreps1, List<Brep> Fillets)
    {
      var rc = false;
      
      if (_radius > 0.0)
      {
        if (_nBlendType == 0 || _nBlendType == 2 || (_nBlendDegree >= 3 && _nBlendDegree <= 5))
        {
          Brep.FilletSurfaceSettings settings = null;
          switch (_nBlendType)
          {
            case 0:
              settings = Brep.FilletSurfaceSettings.CreateRationalArcSettings(_radius, _tol, _bTrim, ExtendOn);
              break;
            case 1: //historical Fillet
              settings = Brep.FilletSurfaceSettings.CreateNonRationalSettings(_radius, _tol, _nBlendDegree, _dTanSlider, _dInnerSlider, _bTrim, ExtendOn);
              break;
            case 2: // G2Blend
              settings = Brep.FilletSurfaceSettings.CreateG2BlendSettings(_radius, _tol, _bTrim, ExtendOn);
              break;
            default:
              return false;
          }
          // The face pick point and the rail parameter together choose which region of the surface
          // and rail is filleted.
          rc = Brep.CreateFilletSurfaceCurve(_face0, _face0SelPt, _railCurve, _railSelPt, settings, out var res);
          if (rc)
          {
            resBreps0.Clear();
            resBreps1.Clear();
            if (res.OutBreps0 != null && res.OutBreps0.Any())
              resBreps0.AddRange(res.OutBreps0.Where(f => f.IsValid));
            var joinedFillets = Brep.JoinBreps(res.Fillets, _tol * 1.8);
            if (joinedFillets != null && joinedFillets.Any())
              Fillets.AddRange(joinedFillets.Where(f => f.IsValid));
          }
        }
      }
      return rc;
    }

    protected override SurfaceFilletForm CreateForm(SurfaceFilletViewModel viewModel)
    {
      if(viewModel is FilletSrfCrvViewModel)
        return new FilletSrfCrvForm(viewModel as FilletSrfCrvViewModel);
      return null;
    }

    protected override SurfaceFilletViewModel CreateViewModel()
    {
      return new FilletSrfCrvViewModel(_radius, _dInnerSlider, _dTanSlider, _nBlendType, 
        _nBlendDegree, _nRailDegree, _bTrim, _bJoin, _bContinueAcrossFaces, _bZebraMode, FilletIsInitialized);
    }

    /// <summary>
    /// Clears the rail state before the base reset, so a new run or an aborted pick never reuses an
    /// earlier rail.
    /// </summary>
    protected override void ResetAll()
    {
      _railCurve = null;
      _railCurveObjRefs = null;
      _railSelPt = RhinoMath.UnsetValue;
      base.ResetAll();
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      GetSettings();
      ResetAll();

      _doc = doc;
      _tol = doc.ModelAbsoluteTolerance;
      CreateOptions();

      doc.Objects.UnselectAll();
      doc.Views.Redraw();

      var rc = Result.Nothing;
      var gs = new GetObject();
      gs.ClearObjects();
      gs.DisablePreSelect();
      gs.OneByOnePostSelect = true;
      gs.AcceptNumber(true, true);
      rc = GetSurface(Localization.LocalizeString("Select a surface near a curve.", 2480), doc, gs, mode, out _face0Ref, out _face0, out _face0SelPt, out _surfObjref0, out _surfAttributes0);
      if (rc != Result.Success)
      {
        ResetAll();
        SaveSettings();
        return rc;
      }

      gs.ClearObjects();
      gs.DeselectAllBeforePostSelect = false;
      // GetCurve fills the rail curve, its pick parameter and the object references it came from.
      rc = GetCurve(Localization.LocalizeString("Select a curve near the surface selection point.", 2481), doc, gs, mode, _tol, out _railCurve, out _railSelPt, out _railCurveObjRefs);
      gs.GeometryFilter = Rhino.DocObjects.ObjectType.Curve;
      if (rc != Result.Success)
      {
        ResetAll();
        SaveSettings();
        return rc;
      }

      // Unselects the picked rail objects, skipping null entries.
      foreach(var crv in _railCurveObjRefs)
      {
        if(crv != null)
        {
          crv.Object().Select(false);
        }
      }

      var go = new GetOption();
      return RunCommandPreview(doc, mode, go, false);
    }
  }

  /// <summary>
  /// View model for a surface-to-rail dialog; it carries no radius and passes false for the extend
  /// flag.
  /// </summary>
  class FilletSrfToRailViewModel : SurfaceFilletViewModel
  {
    public FilletSrfToRailViewModel(double innerSlider, double tanSlider, int nBlendType, int nDegree, int nRailDegree, bool bTrim, bool bJoin,bool bContinueAcrossFaces, bool bZebra)
      : base(innerSlider, tanSlider, nBlendType, nDegree, nRailDegree, bTrim, bJoin, false, bContinueAcrossFaces, bZebra)
    {
      
    }
  }

  class FilletSrfToRailForm : SurfaceFilletForm
  {
    public FilletSrfToRailForm(FilletSrfToRailViewModel viewModel) : base(viewModel)
    {
      base.Title = Localization.LocalizeString("Fillet Surface to Rail", 3535);
    }

    protected override bool AllowExtend => false;

    protected override bool AllowContinue => false;

    /// <summary>
    /// Hides the base ViewModel with a typed one, which is null when the view model is of another
    /// type.
    /// </summary>
    public new FilletSrfToRailViewModel ViewModel => _viewModel as FilletSrfToRailViewModel;
  }
}
