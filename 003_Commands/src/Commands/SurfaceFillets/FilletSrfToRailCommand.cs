/*
 * Creates a fillet from a rail curve lying on one surface to a second surface in Rhino. RunCommand
 * picks the rail curve, the surface that holds it and the second surface, then hands over to the
 * base preview loop. CreateFillets builds a SurfaceToRailFillet from _face0, _railCurve and _face1
 * and calls the builder method that matches the chosen blend options. The rail's object references
 * are written to history from slot 301 onward. GetHistoryInfo reads them back and rebuilds
 * _railCurve, and ResetAll clears both rail fields.
 */
using Commands.Options;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using static Commands.Options.FilletModeOptionDefinition;

namespace Commands.Commands.SurfaceFillets
{
  [Guid("6DA13D8A-5B3A-45C7-9B3B-16C4F95517F1")]
  public class FilletSrfToRailCommand : SurfaceFilletCommandBase
  {
    public override string EnglishName => LOC.COMMANDNAME("FilletSrfToRail");
    protected override bool AllowExtend => false;
    protected override bool AllowContinue => false;

    /// <summary>
    /// Starts at 0.001, but RunCommand replaces it with the model absolute tolerance; it is used
    /// both for joining rail pieces and for building the fillet.
    /// </summary>
    protected double _tol = 0.001;
    
    /// <summary>
    /// Single curve used as the rail; on replay it is the join of every curve in _railCurveObjRefs.
    /// </summary>
    internal Curve _railCurve;
    internal ObjRef[] _railCurveObjRefs;

    protected override void SaveInputGeometry(File3dmObjectTable t, File3dmStringTable s, ObjectAttributes inp)
    {
      base.SaveInputGeometry(t, s, inp);

      if (_railCurve != null)
      {
        // Stores the joined rail curve with the input attributes, and keys its new id under
        // "CurveId" in the string table.
        Guid id = t.AddCurve(_railCurve, inp);
        s.SetString("CurveId", id.ToString()); // Serialize ID for later
      }
    }

    protected override void SetHistoryInfo(HistoryRecord history, List<Guid> creation_order_ids)
    {
      base.SetHistoryInfo(history, creation_order_ids);

      // Slot layout: 301 holds the count, then one reference per slot, so three rails fill slots
      // 302 to 304. This relies on _railCurveObjRefs having been set.
      int nextindex = 301;
     
      history.SetInt(nextindex++, _railCurveObjRefs.Length);
      for (int i = 0; i < _railCurveObjRefs.Length; i++)
      {
        history.SetObjRef(nextindex++, _railCurveObjRefs[i]);
      }
    }

    protected override bool GetHistoryInfo(ReplayHistoryData historyData, out Guid[] creation_order_ids)
    {
      if (!base.GetHistoryInfo(historyData, out creation_order_ids))
      {
        return false;
      }

      // Records at or below this history version kept one reference directly in slot 301 with no
      // count, so they are read that way.
      if (historyData.HistoryVersion <= 20250526)
      {
        // Before multi rail curves fillets
        _railCurveObjRefs = new ObjRef[1];
        _railCurveObjRefs[0] = historyData.GetRhinoObjRef(301);
        if (_railCurveObjRefs[0] == null)
        {
          return false;
        }
        _railCurve = _railCurveObjRefs[0].Curve();
        if (_railCurve == null)
        {
          return false;
        }
      }
      else
      {
        int nextindex = 301;
        int railCurveCount;
        if (!historyData.TryGetInt(nextindex++, out railCurveCount))
        {
          return false;
        }

        _railCurveObjRefs = new ObjRef[railCurveCount];
        for (int i = 0; i < railCurveCount; i++)
        {
          _railCurveObjRefs[i] = historyData.GetRhinoObjRef(nextindex++);
        }

        // A zero count or any unresolved reference stops the replay.
        if (_railCurveObjRefs.Any() == false || _railCurveObjRefs.Any(o => o == null))
        {
          return false;
        }

        var railCurves = _railCurveObjRefs
          .Select(o => o.Curve())
          .Where(c => c != null)
          .ToArray();
        if (!railCurves.Any())
        {
          return false;
        }
        // The pieces must join into exactly one curve within _tol; two pieces sharing an endpoint
        // give one result, while a gap gives two and fails.
        var joinResult = Curve.JoinCurves(railCurves, _tol);
        if (joinResult.Length != 1)
        {
          return false;
        }
        _railCurve = joinResult[0];
      }




        return true;
    }

    protected override bool CreateFillets(List<Brep> resBreps0, List<Brep> resBreps1, List<Brep> Fillets)
    {
      bool rc = false;

      SurfaceToRailFillet stf = new SurfaceToRailFillet(_face0, _railCurve, _face1, _face1SelPt, _tol);
      if (stf.IsInitialized())
      {
        // Trimming runs before the fillet is built and fills resBreps0 and resBreps1.
        if (_bTrim)
          stf.TrimBreps(ExtendOn, resBreps0, resBreps1);

        // The sliders only affect the Polynomial blends; an unlisted blend degree leaves rc false.
        switch (_nBlendType)
        {
          case FilletModeOptionDefinition.BlendType.CircularArc:
            rc = stf.RationalArcs(_nRailDegree, ExtendOn, Fillets);
            break;
          case FilletModeOptionDefinition.BlendType.Polynomial:
            switch (_nBlendDegree)
            {
              case BlendDegree.Cubic:
                rc = stf.NonRationalCubic(_nRailDegree, _dTanSlider, ExtendOn, Fillets);
                break;
              case BlendDegree.Quartic:
                rc = stf.NonRationalQuartic(_nRailDegree, _dTanSlider, _dInnerSlider, ExtendOn, Fillets);
                break;
              case BlendDegree.Quintic:
                rc = stf.NonRationalQuintic(_nRailDegree, _dTanSlider, _dInnerSlider, ExtendOn, Fillets);
                break;
              default:
                rc = false;
                break;
            }
            break;
          case FilletModeOptionDefinition.BlendType.G2Quintic:
            rc = stf.G2ChordalQuintic(_nRailDegree, ExtendOn, Fillets);
            break;
        }
      }

      // Runs backward so RemoveAt never shifts items not yet visited. Invalid breps are dropped
      // from all three lists even when rc is false or the builder failed to initialize.
      for (int i = Fillets.Count - 1; i >= 0; i--)
      {
        if (!Fillets[i].IsValid)
          Fillets.RemoveAt(i);
      }
      for (int i = resBreps0.Count - 1; i >= 0; i--)
      {
        if (!resBreps0[i].IsValid)
          resBreps0.RemoveAt(i);
      }
      for (int i = resBreps1.Count - 1; i >= 0; i--)
      {
        if (!resBreps1[i].IsValid)
          resBreps1.RemoveAt(i);
      }
      return rc;
    }

    protected override SurfaceFilletForm CreateForm(SurfaceFilletViewModel viewModel)
    {
      // A view model of another type gives no form.
      if (viewModel is not FilletSrfToRailViewModel)
      {
        return null;
      }
      return new FilletSrfToRailForm(viewModel as FilletSrfToRailViewModel);
    }

    protected override SurfaceFilletViewModel CreateViewModel()
    {
      // Copies the current option fields into the view model for the form.
      return new FilletSrfToRailViewModel(_dInnerSlider, _dTanSlider, _nBlendType, _nBlendDegree, _nRailDegree, _bTrim, _bJoin, _bContinueAcrossFaces, _bZebraMode);
    }

    protected override void ResetAll()
    {
      // Rail state is cleared here because the base reset handles only the shared fields.
      _railCurve = null;
      _railCurveObjRefs = null;
      base.ResetAll();
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Settings load before ResetAll, so saved options survive while geometry from an earlier run
      // is cleared.
      GetSettings();
      ResetAll();
      _doc = doc;
      _tol = doc.ModelAbsoluteTolerance;

      CreateOptions();

      doc.Objects.UnselectAll();
      doc.Views.Redraw();

      Result rc;      

      // One GetObject serves all three picks and is cleared between them. Post-pick deselection is
      // off, so earlier picks stay highlighted.
      GetObject go = new GetObject();
      go.ClearObjects();
      go.DisablePreSelect();
      go.OneByOnePostSelect = true;
      go.AcceptNumber(false, false);
      go.DeselectAllBeforePostSelect = false;
      double railCurveSelParameter;
      rc = GetCurve(Localization.LocalizeString("Select a curve that is on a surface.", 2441), doc, go, mode, _tol, out _railCurve, out railCurveSelParameter, out _railCurveObjRefs);
      // Each failed pick resets state and saves settings before returning its result.
      if (rc != Result.Success)
      {
        ResetAll();
        SaveSettings();
        return rc;
      }

      go.ClearObjects();
      rc = GetSurface(Localization.LocalizeString("Select surface that contains the curve.", 2442), doc, go, mode, out _face0Ref, out _face0, out _face0SelPt, out _surfObjref0, out _surfAttributes0);
      if (rc != Result.Success)
      {
        ResetAll();
        SaveSettings();
        return rc;
      }

      go.ClearObjects();
      rc = GetSurface(Localization.LocalizeString("Select second surface on the fillet side.", 2443), doc, go, mode, out _face1Ref, out _face1, out _face1SelPt, out _surfObjref1, out _surfAttributes1);
      if (rc != Result.Success)
      {
        ResetAll();
        SaveSettings();
        return rc;
      }

      // Rail curves are unselected before the preview starts; a null reference is skipped.
      foreach (var o in _railCurveObjRefs) { o?.Object().Select(false); }
      GetOption go2 = new GetOption();
      return RunCommandPreview(doc, mode, go2, true);
    }
  }
}
