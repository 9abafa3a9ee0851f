#pragma warning disable 1591
using System.Collections.Generic;
using System;
using System.Drawing;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Geometry.Collections;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Display;
using Rhino.Runtime.InteropWrappers;
using Rhino.Runtime;
using Rhino.DocObjects.Tables;
using Rhino.ApplicationSettings;

namespace Commands.Commands
{
  /// <summary>
  /// Stateless helpers shared by the refit-trim, split-refit and fit-curve commands; every piece of
  /// state lives in locals of the Pick methods or in the conduits and dialog passed to them.
  /// </summary>
  static class SurfaceRefittingCommandHelpers
  {
    public delegate bool GetBool();
    public delegate int GetInt();

    const bool bAlwaysShowSurfaceDev = false;
    #region helper functions
    // When an index was returned, set the matching option, then return the index.
    // A negative index is passed through unchanged.
    static int RequestedOption(int index, Rhino.Input.Custom.OptionToggle option, bool value)
    {
      // Setting CurrentValue before the index comes back means the dispatch branch that later
      // reads option.CurrentValue sees the dialog's value, just as if the user had clicked the
      // option on the command line.
      if (index >= 0) option.CurrentValue = value;
      return index;
    }

    /// <summary>
    /// Integer counterpart, used for the Degree option. Turning a dialog request into the same
    /// option index as a command-line click lets a single dispatch chain serve both sources.
    /// </summary>
    static int RequestedOption(int index, Rhino.Input.Custom.OptionInteger option, int value)
    {
      if (index >= 0) option.CurrentValue = value;
      return index;
    }

    /// <summary>
    /// Whether the deviation options are shown. Driven by a plug-in setting,
    /// defaulting to off - the setting has to be enabled explicitly before the
    /// options appear.
    /// </summary>
    internal static bool DeviationDisplayEnabled
    {
      // The setting defaults to false, so the deviation options stay hidden until something writes
      // true through the setter.
      get { return CommandsPlugIn.Instance.Settings.GetBool("RefitTrimDeviationDisplay", false); }
      // Stored in the plug-in's settings object, so every helper below, including FitTrim and
      // SplitRefitSrf, reads the same value when it decides whether to pass a DeviationDisplay on.
      set { CommandsPlugIn.Instance.Settings.SetBool("RefitTrimDeviationDisplay", value); }
    }

    /// <summary>
    /// Adds the ShowDeviation command option, unless the setting keeps the
    /// deviation display hidden. Returns -1 when not shown.
    /// </summary>
    static int AddShowDeviationOption(GetBaseClass get, string name, ref Rhino.Input.Custom.OptionToggle option)
    {
      // Returning -1 is safe for the dispatch chains: a real option index is never negative, and
      // RequestedOption passes -1 through without touching the option, so a hidden ShowDeviation
      // option can never be matched.
      return DeviationDisplayEnabled ? get.AddOptionToggle(name, ref option) : -1;
    }

    #endregion

   #region PickFitTrimEdge
    /// <summary>
    /// Two phases. First a pick loop repeats until the user picks a trimming edge on a single-face,
    /// single-loop brep that spans the surface and whose first FitTrim succeeds. Then an option
    /// loop refits on every change, with a nested loop for knot editing. On Enter it returns
    /// Success, sets nDegree to the chosen degree and knotExtrema to the extra knot parameters, and
    /// leaves the object's grips off. On Cancel it restores the grips and returns Cancel.
    /// </summary>
    internal static Result PickFitTrimEdgeStuff(
      RhinoDoc doc,
      out BrepEdge brepEdge,
      out BrepFace brepFace,
      out ObjRef brepObjRef,
      out int nDegree,
      ref double[] knotExtrema,
      ref bool bSections,
      ref bool bDeleteInput,
      ref bool bMidpoints,
      ref bool bShowDeviation,
      DeviationAnalysis analysis,
      DeviationDisplay display,
      string dialogTitle,
      out double maxDev,
      out bool isTransposed,
      out bool bGripsOn)
    {

      // Out parameters are set up front because several early returns leave the method before they
      // would otherwise be assigned.
      brepEdge = null;
      nDegree = 0;
      bGripsOn = false;

      // The toggles are built once, outside every loop, so their values carry over when each new
      // GetObject, GetOption or knot getter re-adds them by reference. This toggle is shown as
      // CreateBeziers and feeds bSections.
      Rhino.Input.Custom.OptionToggle occDividerOpt = new Rhino.Input.Custom.OptionToggle(bSections, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 2131), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 2132));

      Rhino.Input.Custom.OptionToggle occDivideInputOpt = new Rhino.Input.Custom.OptionToggle(bDeleteInput, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 2129), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 2130));

      Rhino.Input.Custom.OptionToggle occMidpointsOpt = new Rhino.Input.Custom.OptionToggle(bMidpoints, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 2131), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 2132));

      Rhino.Input.Custom.OptionToggle occShowDeviationOpt = new Rhino.Input.Custom.OptionToggle(bShowDeviation, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 2131), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 2132));


      brepFace = null;
      brepObjRef = null;
      // Flow direction from the native check: 0 or 1 selects the parameter direction the edge runs
      // across, and a negative value means the edge does not span the surface.
      int flowDirection = 0;
      // NaN marks "not measured yet"; DeviationPrompt and ShownSurfaceDeviation both treat NaN as
      // absent, because comparisons with NaN are false.
      maxDev = double.NaN;
      double srfDev = double.NaN;
      // Extra knot parameters chosen by the user, in the face surface's own parameter domain along
      // the flow direction, kept sorted ascending. FitTrim normalizes them to 0..1 before each
      // refit.
      List<double> ts = new List<double>();
      isTransposed = false;
      GetResult rc;
      // Stays null until an edge is picked; a new conduit is made for each picked edge.
      DrawSurfaceConduit surfaceConduit = null;
      while (true)
      {

        // A fresh getter each pass, because options are added to a getter and the pass must show
        // the toggles' current values.
        GetObject get_edge = new GetObject();
        get_edge.SubObjectSelect = true;
        get_edge.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select a trimmed surface edge", 2049));
        // Only edges that are trimming boundaries can be picked, so brepObjRef.Edge() below refers
        // to a trim edge of a face.
        get_edge.GeometryFilter = ObjectType.EdgeFilter;
        get_edge.GeometryAttributeFilter = Rhino.Input.Custom.GeometryAttributeFilter.TrimmingBoundaryEdge;

        int occDividerOptIndex = get_edge.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("CreateBeziers", 2313), ref occDividerOpt);
        int occDivideInputOptIndex = get_edge.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("DeleteInput", 2125), ref occDivideInputOpt);
        int occShowDeviationOptIndex = AddShowDeviationOption(get_edge, Rhino.UI.Localization.LocalizeCommandOptionName("ShowDeviation", 3257), ref occShowDeviationOpt);

        rc = get_edge.Get();
        // An option click only updates the matching ref flag and prompts again; nothing is fitted
        // before an edge is chosen.
        if (rc == Rhino.Input.GetResult.Option)
        {
          if (get_edge.Option().Index == occDividerOptIndex)
          {
            bSections = occDividerOpt.CurrentValue;
          }

          if (get_edge.Option().Index == occDivideInputOptIndex)
          {
            bDeleteInput = occDivideInputOpt.CurrentValue;
          }

          if (get_edge.Option().Index == occShowDeviationOptIndex)
          {
            bShowDeviation = occShowDeviationOpt.CurrentValue;
          }

          continue;
        }

        // Anything other than exactly one picked object (Escape, Enter, a failed pick) ends the
        // whole method with Cancel.
        if (rc != Rhino.Input.GetResult.Object || get_edge.ObjectCount != 1)
        {
          return Rhino.Commands.Result.Cancel;
        }

        brepObjRef = get_edge.Object(0);
        // The object's grip state is recorded before grips are switched off further down, so the
        // Cancel path can put it back.
        bGripsOn = brepObjRef.Object().GripsOn;

        surfaceConduit = new DrawSurfaceConduit(doc, bGripsOn, analysis, display);
        // The conduit starts in the same ShowDeviation state as the toggle, so the first preview
        // already matches the prompt.
        surfaceConduit.ShowDeviation(bShowDeviation);

        if (brepObjRef != null)
        {
          brepEdge = brepObjRef.Edge();

          if (brepEdge != null)
          {
            Brep brep = brepObjRef.Brep();
            // Only a single-face brep is accepted. Deselecting and redrawing clears the rejected
            // pick from view before the loop prompts again.
            if (brep.Faces.Count != 1)
            {
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Selected Brep can only have one face.", 4084));
              doc.Objects.Select(brepObjRef, false);
              doc.Views.Redraw();
              continue;
            }
            else if (brep.Faces.Count > 1)
            {
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Selected Brep can only have one face.", 4085));
              continue;
            }

            // With one face, the picked edge necessarily belongs to Faces[0], and that face is
            // what gets refit.
            brepFace = brep.Faces[0];

            // A face with more than one loop (an outer boundary plus holes) is refused; the same
            // message comes from RefitTrimFailureMessage for MultipleLoops.
            if (brepFace.Loops.Count != 1)
            {
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Selected Brep cannot have multiple loops.", 4086));
              doc.Objects.Select(brepObjRef, false);
              doc.Views.Redraw();
              continue;
            }

            // Only raw native pointers go to the native call, so nothing in managed code keeps the
            // face or edge wrappers reachable during the call.
            flowDirection = UnsafeNativeMethods.RHC_RhinoRefitTrimFlowDirection(Interop.NativeGeometryConstPointer(brepFace), Interop.NativeGeometryConstPointer(brepEdge), doc.ModelAbsoluteTolerance);

            // KeepAlive holds both wrappers alive until after the native call returns, so the
            // garbage collector cannot finalize them and free the native geometry while the
            // pointers are still in use.
            GC.KeepAlive(brepFace);
            GC.KeepAlive(brepEdge);

            // A negative direction means the edge does not cross the surface cleanly, so the pick
            // is refused with the matching user message.
            if (flowDirection < 0)
            {
              RhinoApp.WriteLine(RefitTrimFailureMessage(RefitTrimFailure.EdgeDoesNotSpanSurface));
              doc.Objects.Select(brepObjRef, false);
              doc.Views.Redraw();
              continue;
            }
            // isTransposed is true for direction 1. GetKnotVector and FitTrim use it to choose the
            // other parameter direction for the knots (bUFlow = !isTransposed).
            isTransposed = (1 == flowDirection);

            // The preview colour follows the input object's layer when DeleteInput is on, and
            // otherwise the current layer. The same expression is repeated wherever DeleteInput
            // can change.
            surfaceConduit._surfColor = bDeleteInput && brepObjRef != null ? doc.Layers[brepObjRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;

            Brep brep1;
            // First fit, with degree 0 and no extra knots. A non-null brep ends the pick loop. On
            // failure FitTrim has already printed the reason, and the edge is deselected so the
            // user can pick again.
            if (null != (brep1 = FitTrim(doc, brepFace, brepEdge, isTransposed, 0, ts, bSections, surfaceConduit, ref maxDev, ref srfDev)))
            {
              break;
            }

            doc.Objects.Select(brepObjRef, false);
            doc.Views.Redraw();
          }


        }

      }
      // Grips are switched off while the preview runs; the ShowGrips option only changes what the
      // conduit draws. They are put back only on the Cancel path.
      brepObjRef.Object().GripsOn = false;
      // Starts from the object's own grip state and then follows the ShowGrips option.
      bool bGripsOnInput = bGripsOn;
      doc.Views.Redraw();

      // The dialog exists only when a title is given. A using statement over a null resource is
      // legal in C# and simply skips Dispose, so every use below checks dialog for null.
      using (DeviationDialog dialog = dialogTitle != null
        ? new DeviationDialog(doc, dialogTitle, analysis, display, false, false) : null)
      {

        // One undo stack of ts snapshots per degree. Switching degree saves the current knots
        // under the old degree and restores the latest snapshot of the new one, so each degree
        // keeps its own knot history.
        Dictionary<int, List<List<double>>> dToListList = new Dictionary<int, List<List<double>>>();

        // The stack for the current degree. Undo, knot edits and the knot prompt's AcceptUndo all
        // work on whatever list this variable points to.
        List<List<double>> useThisList = new List<List<double>>();
        // The face's degree in the flow direction is the starting degree and also the lowest
        // degree the option allows.
        nDegree = brepFace.Degree(flowDirection);
        dToListList.Add(nDegree, useThisList);

        int minimumDegree = nDegree;

        // The Degree option runs from the face's own degree up to 31.
        Rhino.Input.Custom.OptionInteger occDegreeOpt = new Rhino.Input.Custom.OptionInteger(minimumDegree, minimumDegree, 31);
        Rhino.Input.Custom.OptionToggle occShowGripsOpt = new Rhino.Input.Custom.OptionToggle(bGripsOnInput, Rhino.UI.Localization.LocalizeCommandOptionValue("Off", 2135), Rhino.UI.Localization.LocalizeCommandOptionValue("On", 2136));

        // The degree actually passed to each refit. It follows the option only when the option's
        // value is at least the face's degree.
        int blending_degree = nDegree;

        List<Curve> crvs = new List<Curve>();
        FitRequest dlgRequest = new FitRequest();

        while (true)
        {
          // Cleared on every pass; knot editing rebuilds it from ts each time it is entered.
          crvs.Clear();
          GetOption get_rc = new GetOption();

          // With AcceptNothing, Enter returns GetResult.Nothing. That makes i = -1 below and ends
          // the loop with Success, because rc is not Cancel.
          get_rc.AcceptNothing(true);
          // The prompt carries the latest edge and surface deviations, which are updated by each
          // refit through maxDev and srfDev.
          string pressEnterMsg = Rhino.UI.Localization.LocalizeString("Press Enter when done", 2293) + DeviationPrompt(maxDev, srfDev);
          get_rc.SetCommandPrompt(pressEnterMsg);

          int occDividerOptIndex = get_rc.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("CreateBeziers", 2314), ref occDividerOpt);
          int occDivideInputOptIndex = get_rc.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("DeleteInput", 2125), ref occDivideInputOpt);
          int occShowGripsOptIndex = get_rc.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("ShowGrips", 2560), ref occShowGripsOpt);
          int occShowDeviationOptIndex = AddShowDeviationOption(get_rc, Rhino.UI.Localization.LocalizeCommandOptionName("ShowDeviation", 3258), ref occShowDeviationOpt);

          int occDegreeOptIndex = -1;
          // The Degree option is offered only when the underlying surface has a NURBS form.
          // Otherwise its index stays -1 and the dialog is sent Degree = null.
          if (brepFace.UnderlyingSurface().HasNurbsForm() != 0)
          {
            occDegreeOptIndex = get_rc.AddOptionInteger(Rhino.UI.Localization.LocalizeCommandOptionName("Degree", 2003), ref occDegreeOpt);
          }

          int occMinimizeKnotsOptIndex = get_rc.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("EditKnots", 2315));

          // A request that is already waiting is handled at once, without showing the prompt. rc
          // is set to Cancel so the code below takes the same path as a request that arrives
          // during Get.
          bool dlgRequested = dialog != null && dialog.TakeReadyRequest(out dlgRequest);
          if (dlgRequested)
          {
            rc = Rhino.Input.GetResult.Cancel;
          }
          else
          {
            // The dialog is given the current option values before each prompt, so its controls
            // match the command line.
            if (dialog != null) dialog.ShowOptions(new FitOptions
            {
              Degree = occDegreeOptIndex < 0 ? (int?)null : blending_degree,
              MinimumDegree = minimumDegree,
              CreateBeziers = occDividerOpt.CurrentValue,
              DeleteInput = occDivideInputOpt.CurrentValue,
              ShowGrips = occShowGripsOpt.CurrentValue,
              ShowDeviation = occShowDeviationOpt.CurrentValue,
              EditKnots = false,
            });

            rc = get_rc.Get();
            // A Cancel result counts as a dialog request only if the dialog actually holds one.
            // Otherwise it is a real cancel and falls through with i = -1.
            dlgRequested = rc == Rhino.Input.GetResult.Cancel && dialog != null && dialog.TakeRequest(out dlgRequest);
          }

          // Only an option result gives an index; Enter, a real Cancel and every other result give
          // -1 and leave the loop below.
          int i = rc == Rhino.Input.GetResult.Option ? get_rc.Option().Index : -1;

          if (dlgRequested)
          {
            // Measure refits with the current settings without leaving the loop. Confirming is done
            // with Enter or the dialog's accept.
            if (dlgRequest.Control == FitControl.Measure)
            {
              // Measure refits with the current degree, knots and Bezier setting but changes no
              // option, then prompts again.
              FitTrim(doc, brepFace, brepEdge, isTransposed, blending_degree, ts, bSections, surfaceConduit, ref maxDev, ref srfDev);
              doc.Views.Redraw();
              continue;
            }
            // Turns the dialog control into the option index a click would give. Degree maps only
            // if it differs from the current degree, and EditKnots only when switched on.
            // CreateBeziers, DeleteInput and ShowGrips set their options first through
            // RequestedOption. Any other control maps to -1.
            i = dlgRequest.Control == FitControl.Degree ? (dlgRequest.Integer != blending_degree ? RequestedOption(occDegreeOptIndex, occDegreeOpt, dlgRequest.Integer) : -1) : dlgRequest.Control == FitControl.CreateBeziers ? RequestedOption(occDividerOptIndex, occDividerOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.DeleteInput ? RequestedOption(occDivideInputOptIndex, occDivideInputOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.ShowGrips ? RequestedOption(occShowGripsOptIndex, occShowGripsOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.EditKnots && dlgRequest.Toggle ? occMinimizeKnotsOptIndex : -1;
            // A dialog request that maps to no option needs no action and must not end the loop,
            // so it prompts again instead of falling into the break below.
            if (i < 0) continue;
          }

          // Enter, Escape or any non-option result leaves the option loop. rc tells Success from
          // Cancel after the loop.
          if (i < 0)
          {
            break;
          }

          if (i == occDividerOptIndex)
          {
            // bSections is the ref flag returned to the caller, and it is also what FitTrim uses
            // to split the result into Bezier sections.
            bSections = occDividerOpt.CurrentValue;
            FitTrim(doc, brepFace, brepEdge, isTransposed, blending_degree, ts, bSections, surfaceConduit, ref maxDev, ref srfDev);
            doc.Views.Redraw();
          }


          else if (i == occDivideInputOptIndex)
          {
            // DeleteInput changes only the preview colour, so no refit is needed.
            bDeleteInput = occDivideInputOpt.CurrentValue;
            surfaceConduit._surfColor = bDeleteInput && brepObjRef != null ? doc.Layers[brepObjRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;
            doc.Views.Redraw();
          }

          else if (i == occShowGripsOptIndex)
          {
            bGripsOnInput = occShowGripsOpt.CurrentValue;
            // ShowGrips affects only the conduit; the document object's grips stay off until
            // Cancel restores them.
            surfaceConduit.m_bGripsOn = bGripsOnInput;
            doc.Views.Redraw();
          }

          else if (i == occShowDeviationOptIndex)
          {
            // The ref flag is updated along with the conduit so the caller gets the final choice.
            bShowDeviation = occShowDeviationOpt.CurrentValue;
            surfaceConduit.ShowDeviation(bShowDeviation);
            doc.Views.Redraw();
          }

          else if (i == occDegreeOptIndex)
          {
            // A degree below the face's own degree is not taken; blending_degree keeps its old
            // value in that case.
            if (occDegreeOpt.CurrentValue >= nDegree)
            {
              blending_degree = occDegreeOpt.CurrentValue;
            }

            // useThisList still points at the stack of the degree being left, so the current knots
            // are saved there. Example: at degree 3 with ts = [0.5], choosing 5 pushes [0.5] onto
            // stack 3, creates an empty stack 5, clears ts and refits. Going back to 3 pushes []
            // onto stack 5, pops [0.5] from stack 3 and refits with it.
            useThisList.Add(new List<double>(ts));

            // From here on, useThisList refers to the new degree's stack. If that stack exists but
            // is empty, ts and the preview are left as they are.
            if (dToListList.TryGetValue(blending_degree, out useThisList))
            {
              if (useThisList.Count > 0)
              {
                // ts now refers to the popped list itself. crvs need not be rebuilt here because
                // knot editing rebuilds it from ts on entry.
                ts = useThisList[useThisList.Count - 1];
                useThisList.RemoveAt(useThisList.Count - 1);
                FitTrim(doc, brepFace, brepEdge, isTransposed, blending_degree, ts, bSections, surfaceConduit, ref maxDev, ref srfDev);
                doc.Views.Redraw();
              }
            }
            else
            {
              // First visit to this degree: it gets a new empty history and the fit starts with no
              // extra knots.
              useThisList = new List<List<double>>();
              blending_degree = occDegreeOpt.CurrentValue;
              dToListList.Add(blending_degree, useThisList);
              ts.Clear();
              FitTrim(doc, brepFace, brepEdge, isTransposed, blending_degree, ts, bSections, surfaceConduit, ref maxDev, ref srfDev);
              doc.Views.Redraw();
            }
          }

          else if (i == occMinimizeKnotsOptIndex)
          {
            // Knot editing works on a NURBS copy of the face's surface; picks are constrained to
            // it and iso curves are taken from it.
            NurbsSurface ns = brepFace.ToNurbsSurface();
            // The local bMid is captured by the lambdas below, so changing the Midpoints toggle
            // changes what the picker and the draw conduit see with no need to rebuild them.
            bool bMid = bMidpoints;
            crvs.Clear();

            // Iso curves are taken with direction 1 - flowDirection, which holds the
            // flow-direction parameter constant. crvs[k] is therefore the iso curve at ts[k], and
            // every edit below keeps the two lists in step by index.
            GetKnotExtremaIsoCurves(1 - flowDirection, ns, crvs, ts);

            Color surfaceColorInput = bDeleteInput && brepObjRef != null ? doc.Layers[brepObjRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;

            // The picker and the knot-draw conduit share crvs, and the draw conduit reads
            // ClosestCurve from the picker, so both always refer to the same iso-curve list.
            GetInsertKnotSurfacePoint get_point_on_srf = new GetInsertKnotSurfacePoint(ns, crvs, ts, () => false, () => bMid, 1 - flowDirection, surfaceColorInput);
            SurfaceKnotDraw surfaceKnotDraw = new SurfaceKnotDraw(() => get_point_on_srf.ClosestCurve, crvs, 1 - flowDirection, surfaceColorInput, () => bMid, ns);

            for (; ; )
            {

              // The same getter is reused on every pass, so its options are cleared and added
              // again to show the current toggle values.
              get_point_on_srf.ClearCommandOptions();
              get_point_on_srf.SetCursor(Rhino.UI.CursorStyle.Default);

              int occDividerOptIndex1 = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("CreateBeziers", 2313), ref occDividerOpt);
              int occDivideInputOptIndex1 = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("DeleteInput", 2125), ref occDivideInputOpt);
              int occShowGripsOptIndex1 = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("ShowGrips", 2561), ref occShowGripsOpt);
              int occMidpointsOptIndex = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("Midpoints", 2316), ref occMidpointsOpt);
              int occShowDeviationOptIndex1 = AddShowDeviationOption(get_point_on_srf, Rhino.UI.Localization.LocalizeCommandOptionName("ShowDeviation", 3380), ref occShowDeviationOpt);
              int occAutomaticOptIndex = get_point_on_srf.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Automatic", 2510));

              pressEnterMsg = Rhino.Runtime.HostUtils.RunningOnWindows
                ? Rhino.UI.Localization.LocalizeString("Point on surface to add knot. Hold Ctrl to remove knot. Press Enter when done", 2295)
                : Rhino.UI.Localization.LocalizeString("Point on surface to add knot. Hold CMD to remove knot. Press Enter when done", 2296);
              pressEnterMsg += DeviationPrompt(maxDev, srfDev);
              get_point_on_srf.SetCommandPrompt(pressEnterMsg);

              // Undo is offered only when the current degree's stack has a snapshot to go back to.
              get_point_on_srf.AcceptUndo(useThisList.Count > 0);
              // Constraining to the NURBS copy makes every picked point lie on the surface, so its
              // parameters can be read back below.
              get_point_on_srf.Constrain(ns, false);
              get_point_on_srf.AcceptNothing(true);

              // Both conduits are switched off while the construction points are rebuilt from ts,
              // so no redraw can happen with the points half updated.
              surfaceKnotDraw.Enabled = false;
              surfaceConduit.Enabled = false;
              get_point_on_srf.UpdateConstructionPoints(ts); //update the points because m_closest_curve may have changed
              surfaceKnotDraw.SetPoints(get_point_on_srf.GetConstructionPoints());
              surfaceKnotDraw.Enabled = true;
              surfaceConduit.Enabled = true;
              doc.Views.Redraw();

              // Same dialog handling as the option loop: a waiting request skips the prompt, and a
              // Cancel from Get is checked for a request.
              dlgRequested = dialog != null && dialog.TakeReadyRequest(out dlgRequest);
              if (dlgRequested)
              {
                rc = Rhino.Input.GetResult.Cancel;
              }
              else
              {
                if (dialog != null) dialog.ShowOptions(new FitOptions
                {
                  MinimumDegree = minimumDegree,
                  CreateBeziers = occDividerOpt.CurrentValue,
                  DeleteInput = occDivideInputOpt.CurrentValue,
                  ShowGrips = occShowGripsOpt.CurrentValue,
                  ShowDeviation = occShowDeviationOpt.CurrentValue,
                  EditKnots = true,
                  Midpoints = occMidpointsOpt.CurrentValue,
                  CanUndo = useThisList.Count > 0,
                });
                rc = get_point_on_srf.Get();
                dlgRequested = rc == Rhino.Input.GetResult.Cancel && dialog != null && dialog.TakeRequest(out dlgRequest);
              }

              i = rc == Rhino.Input.GetResult.Option ? get_point_on_srf.Option().Index : -1;
              // Undo can come from the command line (GetResult.Undo) or from the dialog
              // (FitControl.Undo) and is handled by one branch below.
              bool dlgUndo = rc == Rhino.Input.GetResult.Undo;
              if (dlgRequested)
              {
                // Measure refits and stays in knot editing. Turning EditKnots off in the dialog leaves
                // knot editing.
                if (dlgRequest.Control == FitControl.Measure) { FitTrim(doc, brepFace, brepEdge, isTransposed, blending_degree, ts, bSections, surfaceConduit, ref maxDev, ref srfDev); doc.Views.Redraw(); continue; }
                // Switching EditKnots off in the dialog leaves the knot loop and goes back to the
                // option prompt.
                if (dlgRequest.Control == FitControl.EditKnots && !dlgRequest.Toggle) { break; }
                dlgUndo = dlgRequest.Control == FitControl.Undo;
                // Dialog controls map to the knot prompt's own option indices; AddKnots maps to
                // the Automatic option. Degree is not mapped, because the Degree option is not
                // offered while knots are being edited.
                i = dlgRequest.Control == FitControl.CreateBeziers ? RequestedOption(occDividerOptIndex1, occDividerOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.DeleteInput ? RequestedOption(occDivideInputOptIndex1, occDivideInputOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.ShowGrips ? RequestedOption(occShowGripsOptIndex1, occShowGripsOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.Midpoints ? RequestedOption(occMidpointsOptIndex, occMidpointsOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.AddKnots ? occAutomaticOptIndex : -1;
                // A request with no option and no undo needs no action, so the loop prompts again.
                if (i < 0 && !dlgUndo) continue;
              }
              // After a point pick, a non-negative ClosestCurve is read as removing the knot at
              // that index rather than adding one.
              int closest_curve_index = get_point_on_srf.ClosestCurve;

              if (i >= 0)
              {
                if (i == occMidpointsOptIndex)
                {
                  // Midpoints changes only what the picker and the draw conduit show; the fit is
                  // unchanged, so there is no refit.
                  bMid = bMidpoints = occMidpointsOpt.CurrentValue;
                  continue;
                }

                if (i == occDividerOptIndex1)
                {
                  bSections = occDividerOpt.CurrentValue;
                  FitTrim(doc, brepFace, brepEdge, isTransposed, blending_degree, ts, bSections, surfaceConduit, ref maxDev, ref srfDev);
                  doc.Views.Redraw();
                }

                else if (i == occShowDeviationOptIndex1)
                {
                  bShowDeviation = occShowDeviationOpt.CurrentValue;
                  surfaceConduit.ShowDeviation(bShowDeviation);
                  doc.Views.Redraw();
                }

                else if (i == occDivideInputOptIndex1)
                {
                  bDeleteInput = occDivideInputOpt.CurrentValue;
                  surfaceConduit._surfColor = bDeleteInput && brepObjRef != null ? doc.Layers[brepObjRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;
                  doc.Views.Redraw();
                }

                else if (i == occShowGripsOptIndex1)
                {
                  bGripsOnInput = occShowGripsOpt.CurrentValue;
                  surfaceConduit.m_bGripsOn = bGripsOnInput;
                  doc.Views.Redraw();
                }

                else if (i == occAutomaticOptIndex)
                {
                  // Automatic knots: the surface's knots in the flow direction and the current ts
                  // are merged and sorted, and the midpoint of every pair more than SqrtEpsilon
                  // apart is added. Example: knots [0,0,0,0,1,1,1,1] with empty ts give [0.5].
                  // Pressing again merges 0.5 in and gives [0.25, 0.75], so each press halves
                  // every span.
                  List<double> all_double = (flowDirection == 1 ? ns.KnotsV : ns.KnotsU).ToList();
                  all_double.AddRange(ts);
                  all_double.Sort();

                  List<double> new_iso = new List<double>(all_double.Count);

                  for (int j = 1; j < all_double.Count; j++)
                  {
                    // Repeated knots such as the clamped end values produce no midpoint, because
                    // their difference is within SqrtEpsilon.
                    if (Math.Abs(all_double[j - 1] - all_double[j]) > RhinoMath.SqrtEpsilon)
                      new_iso.Add((all_double[j - 1] + all_double[j]) / 2.0);
                  }

                  if (new_iso.Count > 0)
                  {
                    // A single snapshot is taken before the whole batch, so one Undo removes every
                    // knot added by this press.
                    useThisList.Add(new List<double>(ts));
                    for (int j = 0; j < new_iso.Count; j++)
                    {
                      // Each new value goes in at its sorted place in ts, and its iso curve goes
                      // in at the same index in crvs, keeping ts ascending and the two lists
                      // aligned.
                      if (ts.Count == 0)
                      {
                        ts.Add(new_iso[j]);
                        crvs.Add(ns.IsoCurve(1 - flowDirection, new_iso[j]));
                      }
                      else if (new_iso[j] < ts[0] && Math.Abs(new_iso[j] - ts[0]) > RhinoMath.SqrtEpsilon)
                      {
                        ts.Insert(0, new_iso[j]);
                        Curve sideCrv = ns.IsoCurve(1 - flowDirection, new_iso[j]);
                        crvs.Insert(0, sideCrv);
                      }
                      else if (new_iso[j] > ts[ts.Count - 1] && Math.Abs(new_iso[j] - ts[ts.Count - 1]) > RhinoMath.SqrtEpsilon)
                      {
                        ts.Insert(ts.Count, new_iso[j]);
                        Curve sideCrv = ns.IsoCurve(1 - flowDirection, new_iso[j]);
                        crvs.Insert(crvs.Count, sideCrv);
                      }
                      else
                      {
                        // Inner values: a value within SqrtEpsilon of an existing knot is skipped,
                        // and otherwise it is placed between the neighbours that bracket it.
                        for (int k = 0; k < ts.Count - 1; k++)
                        {
                          if (Math.Abs(new_iso[j] - ts[k]) < RhinoMath.SqrtEpsilon)
                          {
                            break;
                          }
                          else if (new_iso[j] > ts[k] && new_iso[j] < ts[k + 1] && Math.Abs(new_iso[j] - ts[k]) > RhinoMath.SqrtEpsilon && Math.Abs(new_iso[j] - ts[k + 1]) > RhinoMath.SqrtEpsilon)
                          {
                            ts.Insert(k + 1, new_iso[j]);
                            Curve sideCrv = ns.IsoCurve(1 - flowDirection, new_iso[j]);
                            crvs.Insert(k + 1, sideCrv);
                            break;
                          }
                        }
                      }

                    }

                    FitTrim(doc, brepFace, brepEdge, isTransposed, blending_degree, ts, bSections, surfaceConduit, ref maxDev, ref srfDev);
                    doc.Views.Redraw();
                  }
                }
              }

              else if (rc == Rhino.Input.GetResult.Point && closest_curve_index >= 0)
              {
                // The snapshot is taken before the removal so Undo can bring the knot back. ts and
                // crvs lose the same index, so they stay aligned.
                useThisList.Add(new List<double>(ts));
                ts.RemoveAt(closest_curve_index);
                crvs.RemoveAt(closest_curve_index);
                FitTrim(doc, brepFace, brepEdge, isTransposed, blending_degree, ts, bSections, surfaceConduit, ref maxDev, ref srfDev);
                doc.Views.Redraw();
              }

              else if (rc == Rhino.Input.GetResult.Point)
              {
                double s = 0.0, t = 0.0;
                // The parameters come from the constrained pick if it has them, otherwise from the
                // closest point on the NURBS copy. If neither works, the else branch below leaves
                // the knot loop.
                if (get_point_on_srf.PointOnSurface(out s, out t) != null || ns.ClosestPoint(get_point_on_srf.Point(), out s, out t))
                {
                  bool bRepeat = false, bKnotAdded = false;
                  // Knots lie in the flow direction: U knots and the s parameter when
                  // flowDirection is 0, V knots and the t parameter when it is 1.
                  NurbsSurfaceKnotList shared_knots = (flowDirection == 1 ? ns.KnotsV : ns.KnotsU);
                  double knotT = flowDirection == 1 ? t : s;

                  for (int j = 0; j < shared_knots.Count; j++)
                  {
                    // A pick within SqrtEpsilon of a knot the surface already has adds nothing,
                    // and the loop prompts again.
                    if (Math.Abs(knotT - shared_knots[j]) < RhinoMath.SqrtEpsilon)
                    {
                      bRepeat = true;
                      break;
                    }
                  }
                  if (bRepeat)
                  {
                    continue;
                  }

                  else
                  {
                    // A snapshot is pushed only in the branch that really inserts, so a rejected
                    // pick leaves nothing empty on the undo stack.
                    if (ts.Count == 0)
                    {
                      useThisList.Add(new List<double>(ts));
                      ts.Add(knotT);
                      crvs.Add(ns.IsoCurve(1 - flowDirection, knotT));
                      bKnotAdded = true;
                    }
                    else
                    {
                      if (knotT < ts[0] && Math.Abs(knotT - ts[0]) > RhinoMath.SqrtEpsilon)
                      {
                        useThisList.Add(new List<double>(ts));
                        ts.Insert(0, knotT);
                        Curve sendCrv = ns.IsoCurve(1 - flowDirection, knotT);
                        crvs.Insert(0, sendCrv);
                        bKnotAdded = true;
                      }
                      else if (knotT > ts[ts.Count - 1] && Math.Abs(knotT - ts[ts.Count - 1]) > RhinoMath.SqrtEpsilon)
                      {
                        useThisList.Add(new List<double>(ts));
                        ts.Insert(ts.Count, knotT);
                        Curve sendCrv = ns.IsoCurve(1 - flowDirection, knotT);
                        crvs.Insert(crvs.Count, sendCrv);
                        bKnotAdded = true;
                      }
                      else
                      {
                        // Only values strictly between ts[0] and the last entry reach this loop. A
                        // near-duplicate of an existing entry sets bRepeat and is dropped.
                        for (int j = 0; j < ts.Count - 1; j++)
                        {
                          if (Math.Abs(knotT - ts[j]) < RhinoMath.SqrtEpsilon)
                          {
                            bRepeat = true;
                            break;
                          }
                          else if (knotT > ts[j] && knotT < ts[j + 1] && Math.Abs(knotT - ts[j]) > RhinoMath.SqrtEpsilon && Math.Abs(knotT - ts[j + 1]) > RhinoMath.SqrtEpsilon)
                          {
                            useThisList.Add(new List<double>(ts));
                            ts.Insert(j + 1, knotT);
                            Curve sendCrv = ns.IsoCurve(1 - flowDirection, knotT);
                            crvs.Insert(j + 1, sendCrv);
                            bKnotAdded = true;
                            break;
                          }
                        }
                      }
                      if (bRepeat)
                      {
                        continue;
                      }
                    }

                    // A value that passed every test without fitting any slot adds nothing, so
                    // there is no refit.
                    if (!bKnotAdded)
                    {
                      continue;
                    }

                    FitTrim(doc, brepFace, brepEdge, isTransposed, blending_degree, ts, bSections, surfaceConduit, ref maxDev, ref srfDev);
                    doc.Views.Redraw();
                  }
                }
                else
                {
                  break;
                }
              }

              else if (dlgUndo)
              {
                // Undo replaces ts with the previous snapshot as a whole, so crvs is rebuilt from
                // it rather than patched. The knot-draw conduit is off during the rebuild.
                if (useThisList.Count > 0)
                {
                  ts = useThisList[useThisList.Count - 1];
                  useThisList.RemoveAt(useThisList.Count - 1);
                  surfaceKnotDraw.Enabled = false;
                  crvs.Clear();
                  GetKnotExtremaIsoCurves(1 - flowDirection, ns, crvs, ts);
                  surfaceKnotDraw.Enabled = true;

                  FitTrim(doc, brepFace, brepEdge, isTransposed, blending_degree, ts, bSections, surfaceConduit, ref maxDev, ref srfDev);
                  doc.Views.Redraw();
                }
              }

              else
              {
                // Enter, Escape or any other result leaves knot editing and returns to the option
                // prompt, not out of the command.
                break;
              }
            }
            surfaceKnotDraw.Enabled = false;
            if (dialog != null)
            {
              // Leaving knot editing through the dialog's accept (with Enter) or its cancel (with
              // Cancel) also ends the option loop. rc then decides Success or Cancel below.
              if (dialog.AcceptRequested && rc == Rhino.Input.GetResult.Nothing) break;
              if (dialog.CancelRequested && rc == Rhino.Input.GetResult.Cancel) break;
            }
          }

          else
          {
            break;
          }

        }


        // Final values are read from the option objects because dialog requests may have changed
        // them through RequestedOption.
        surfaceConduit.Enabled = false;
        // The caller receives the raw, unnormalized parameters; it normalizes them the same way
        // through GetKnotVector when it calls FitTrim.
        knotExtrema = ts.ToArray();
        bSections = occDividerOpt.CurrentValue;
        bDeleteInput = occDivideInputOpt.CurrentValue;

        // A real Cancel restores the grip state recorded at pick time. On Success the grips are
        // left off.
        if (Rhino.Input.GetResult.Cancel == rc)
        {
          brepObjRef.Object().GripsOn = bGripsOn;
          return Rhino.Commands.Result.Cancel;
        }

        // On Success nDegree becomes the degree last used for a refit, which can differ from the
        // face's own degree.
        nDegree = blending_degree;
      }

      return Rhino.Commands.Result.Success;
    }

    #endregion


    #region helper functions

    /// <summary>
    /// Converts knot parameters from the surface's domain to 0..1 over its span vector. bUFlow
    /// false uses direction 1, otherwise direction 0. Example: spans from 2 to 6 with parameters
    /// [5, 3] give [0.75, 0.25], then sorted to [0.25, 0.75]. An empty input returns an empty list,
    /// and the input list is never changed because a copy is worked on.
    /// </summary>
    public static List<double> GetKnotVector(Surface surface, bool bUFlow, IList<double> knotExtrema, double tol)
    {
      List<double> param = new List<double>(knotExtrema);
      if (param.Count > 0)
      {
        int dir = bUFlow == false ? 1 : 0;
        // The first span-vector entry and the entry at SpanCount are the two ends of the domain in
        // that direction.
        double[] e = surface.GetSpanVector(dir);
        double a = e[0];
        double b = e[surface.SpanCount(dir)];

        for (int i = 0; i < param.Count; i++)
        {
          param[i] = (param[i] - a) / (b - a);
        }
        param.Sort();
      }
      return param;
    }

    // Maps a BrepFace.RefitTrim refusal reason to its user-facing description.
    internal static string RefitTrimFailureMessage(RefitTrimFailure failure)
    {
      switch (failure)
      {
        case RefitTrimFailure.MultipleLoops:
          return Rhino.UI.Localization.LocalizeString("Selected Brep cannot have multiple loops.", 4086);
        case RefitTrimFailure.EdgeDoesNotSpanSurface:
          return Rhino.UI.Localization.LocalizeString("Cannot refit this edge: it must run across the surface in U or V without turning back.", 3230);
        case RefitTrimFailure.EdgeExtendsBeyondSurface:
          return Rhino.UI.Localization.LocalizeString("Cannot refit this edge: the surface extends beyond it.", 3231);
        case RefitTrimFailure.OtherEdgesInvalid:
          return Rhino.UI.Localization.LocalizeString("Cannot keep the other trimmed edges of the surface.", 3243);
        case RefitTrimFailure.SplitFailed:
          return Rhino.UI.Localization.LocalizeString("Cannot divide the result into Bezier sections.", 3244);
        // Any other failure value, including the default, gets the generic "cannot fit" message.
        default:
          return Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4095);
      }
    }

    // Surface deviation as the command reports and displays it: a surface deviation
    // not exceeding the edge deviation is not shown, since the edge deviation is the
    // controlling one.
    private static double ShownSurfaceDeviation(double maxDev, double srfDev)
    {
      // Example: maxDev 0.01 with srfDev 0.02 gives 0.02, while srfDev 0.005 gives NaN. With
      // maxDev NaN the surface deviation is always returned, and a NaN srfDev stays NaN because
      // the comparison is false.
      return double.IsNaN(maxDev) || srfDev > maxDev ? srfDev : double.NaN;
    }

    // Lines of the largest surface deviations worth flagging - those deviating
    // measurably. Samples on an edge are kept only when the surface deviation is
    // shown, i.e. when it exceeds the edge deviation.
    private static IEnumerable<Line> SurfaceDeviationLines(double maxDev, params BrepDeviation[] deviations)
    {
      // Null deviations are skipped by the null-conditional access. Because the method uses yield,
      // its body runs only when the conduit enumerates the result.
      foreach (var d in deviations)
      {
        var max = d?.Maximum;
        // A maximum inside the face is always drawn if it is above SqrtEpsilon. A maximum on an
        // edge is drawn only when it would be shown as the surface deviation, meaning it exceeds
        // the edge deviation.
        if (null != max && max.Deviation > RhinoMath.SqrtEpsilon && (max.Component.ComponentIndexType != ComponentIndexType.BrepEdge || !double.IsNaN(ShownSurfaceDeviation(maxDev, max.Deviation))))
          yield return max.Line;
      }
    }

    // The largest deviation of the curves from the trim curve, and the line it is
    // measured along.
    private static double MaxCurveDeviation(RhinoDoc doc, Curve trimCurve, Curve[] curves, out Line maxLine)
    {
      // With no curves the result is NaN and the line stays unset. Otherwise the first curve's
      // line is always taken, and a later one replaces it only if it is longer.
      double maxDev = double.NaN;
      maxLine = Line.Unset;
      for (int i = 0; i < curves.Length; i++)
      {
        Line dev = new Line();
        // The native call writes the deviation line into dev. Its length is the distance used as
        // the deviation.
        UnsafeNativeMethods.RHC_RhinoRefitCrvCalculateMaxDeviation(
          Interop.NativeGeometryConstPointer(trimCurve), Interop.NativeGeometryConstPointer(curves[i]), doc.ModelAbsoluteTolerance, ref dev);
        if (i == 0 || dev.Length > maxDev)
        {
          maxDev = dev.Length;
          maxLine = dev;
        }
      }
      return maxDev;
    }

    /// <summary>
    /// Normalizes the knots, refits the edge with BrepFace.RefitTrim, and writes the edge deviation
    /// to maxDev and the shown surface deviation to srfDev. It returns the refit brep, or null
    /// after printing the failure reason. A null conduit skips all display work, and maxDev and
    /// srfDev are always overwritten.
    /// </summary>
    public static Brep FitTrim(RhinoDoc doc, BrepFace brepFace, BrepEdge brepEdge, bool isTransposed, int nDegree, IList<double> knotExtrema, bool bBezier, DrawSurfaceConduit surfaceConduit, ref double maxDev, ref double srfDev)
    {
      double tol = doc.ModelAbsoluteTolerance;
      // The knots go in the direction across the edge: bUFlow = !isTransposed, which matches the
      // flow direction found when the edge was picked.
      List<double> ts = GetKnotVector(brepFace.UnderlyingSurface(), !isTransposed, knotExtrema, tol);
      Brep brep1;
      Line allDev = default(Line);
      RefitTrimFailure failure = default(RefitTrimFailure);
      brep1 = brepFace.RefitTrim(brepEdge, ts, nDegree, bBezier, tol, ref allDev, ref failure);
      // The edge deviation is the length of the line returned by RefitTrim; an invalid line means
      // none was measured, so the result is NaN.
      maxDev = allDev.IsValid ? allDev.Length : double.NaN;
      srfDev = double.NaN;
      if (null == brep1) RhinoApp.WriteLine(RefitTrimFailureMessage(failure));

      if (surfaceConduit != null)
      {
        // The display settings apply only where the deviation display is enabled.
        DeviationDisplay display = DeviationDisplayEnabled ? surfaceConduit.m_deviationDisplay : null;
        // Surface deviation is measured only for a successful refit, using the analysis object's
        // face sample count.
        var dev = null != brep1 ? SurfaceDeviation(brepFace, brep1, tol, display, surfaceConduit.m_analysis.FacePointCount) : null;
        if (dev != null) srfDev = ShownSurfaceDeviation(maxDev, dev.Maximum.Deviation);
        // The conduit is switched off while all its inputs are replaced, and switched back on only
        // at the end.
        surfaceConduit.Enabled = false;
        // A trim refit has no split sides or trim curve, so anything left over from those is
        // cleared.
        surfaceConduit.SetSurfaces(null, null);
        surfaceConduit.SetBrep(brep1);
        surfaceConduit.SetTrimCurveOnSurface(null);
        // The edge deviation line is drawn only for a successful fit that deviates by more than
        // SqrtEpsilon.
        surfaceConduit.SetDevLine(null != brep1 && maxDev > RhinoMath.SqrtEpsilon ? allDev : Line.Unset);
        surfaceConduit.SetSrfDevLines(SurfaceDeviationLines(maxDev, dev));
        surfaceConduit.SetDeviation(dev?.AToB);
        // The bounding-box diagonal of the original face goes to the analysis as a size scale for
        // the results.
        surfaceConduit.m_analysis.SetResults(maxDev, dev?.Maximum.Deviation ?? double.NaN, new[] { dev?.AToB }, null,
          brepFace.GetBoundingBox(true).Diagonal.Length);
        // After a failed refit the conduit stays off, so nothing from the failed attempt is drawn.
        surfaceConduit.Enabled = null != brep1;
      }
      return brep1;
    }

    /// <summary>
    /// The one-sided surface deviation of a refit toward the original surface,
    /// measured from a copy of the face.
    /// </summary>
    private static BrepDeviation SurfaceDeviation(
      BrepFace brepFace, Brep refit, double tol, DeviationDisplay display, int sampleCount)
    {
      // One-sided measurement from the original trimmed face toward the refit. Samples are kept
      // only when a display needs them.
      var options = new BrepDeviationOptions
      {
        BothDirections = false,
        SampleCount = sampleCount,
        KeepSamples = null != display,
      };
      if (null != display)
        display.Configure(options);
      // DuplicateFace gives a separate one-face brep, so the measurement works on a copy of the
      // face rather than the document object.
      return Brep.ComputeDeviation(brepFace.DuplicateFace(false), refit, tol, options);
    }

    /// <summary>
    /// Builds one brep from the surfaces of every section array. Null arrays and null surfaces are
    /// skipped, no faces gives null, and the naked edges are joined within tol.
    /// </summary>
    private static Brep JoinSections(double tol, params Surface[][] sections)
    {
      var brep = new Brep();
      foreach (var section in sections)
      {
        foreach (var surface in section ?? new Surface[0])
        {
          var sectionBrep = surface?.ToBrep();
          if (null != sectionBrep)
            brep.Append(sectionBrep);
        }
      }
      if (brep.Faces.Count == 0)
        return null;
      brep.JoinNakedEdges(tol);
      return brep;
    }

    /// <summary>
    /// One-sided deviation of one side of a split toward the input face. Null when
    /// the side is missing.
    /// </summary>
    private static BrepDeviation SplitSideDeviation(Brep side, Brep face, double tol, int sampleCount, DeviationDisplay display)
    {
      // Same settings as SurfaceDeviation, but measured from a split side toward the input face.
      var options = new BrepDeviationOptions
      {
        BothDirections = false,
        SampleCount = sampleCount,
        KeepSamples = null != display,
      };
      // The display configures the options only when it draws measures toward the face; the other
      // display mode uses SplitDisplayDeviation instead.
      if (null != display && display.DrawsMeasuresToFace)
        display.Configure(options);
      return null != side ? Brep.ComputeDeviation(side, face, tol, options) : null;
    }

    // The face's sample budget, scaled by the side's share of the face area.
    private static int SplitSideSampleCount(Brep side, double faceArea, int facePointCount)
    {
      // Example with facePointCount 1000 and face area 10: a side of area 3 gets 300 samples, and
      // a side of area 1 gets 100, raised to the floor of 250. The count never exceeds
      // facePointCount, and the floor is never above it. A missing side, or a zero or NaN area,
      // gets half the budget.
      double sideArea = side?.GetArea() ?? 0d;
      if (!(sideArea > 0d) || !(faceArea > 0d))
        return facePointCount / 2;
      int scaled = (int)Math.Round(facePointCount * sideArea / faceArea);
      return Math.Max(Math.Min(250, facePointCount), Math.Min(facePointCount, scaled));
    }

    /// <summary>
    /// Returns the edge indices of side's naked edges that lie on other; both null checks give an
    /// empty set.
    /// </summary>
    private static HashSet<int> SplitSeamEdges(Brep side, Brep other, double tol)
    {
      // Naked edges of one side that lie on the other side along their length are
      // the seams between the two.
      var result = new HashSet<int>();
      if (null == side || null == other)
        return result;

      foreach (var edge in side.Edges)
      {
        if (edge.Valence != EdgeAdjacency.Naked)
          continue;

        bool isSeam = true;
        // An edge counts as a seam only if all three sample points, at 25, 50 and 75 percent of
        // its domain, are within 10 times tol of other. With tol 0.001 that is 0.01.
        foreach (double fraction in new[] { 0.25, 0.5, 0.75 })
        {
          var point = edge.PointAt(edge.Domain.ParameterAt(fraction));
          isSeam &= other.ClosestPoint(point).DistanceTo(point) <= 10 * tol;
        }
        if (isSeam)
          result.Add(edge.EdgeIndex);
      }

      return result;
    }

    /// <summary>
    /// Deviation of the input face toward the split's two sides joined together,
    /// as one measure for display.
    /// </summary>
    private static BrepDeviationMeasure SplitDisplayDeviation(
      Brep face, Surface[] lower, Surface[] upper, double tol, DeviationDisplay display, int facePointCount)
    {
      // Joins both sides into one brep so the measure runs from the face toward the whole split
      // result. It gives null when neither side has surfaces.
      var combined = JoinSections(tol, lower, upper);
      if (null == combined)
        return null;
      var options = new BrepDeviationOptions
      {
        BothDirections = false,
        SampleCount = facePointCount,
      };
      // display is used with no null check, so this is called only when a display is available.
      display.Configure(options);
      return Brep.ComputeDeviation(face, combined, tol, options)?.AToB;
    }

    /// <summary>
    /// Null deviations and NaN maxima are ignored. On a tie the earlier argument is kept, and null
    /// is returned when none qualify.
    /// </summary>
    private static BrepDeviation LargestDeviation(params BrepDeviation[] deviations)
    {
      BrepDeviation largest = null;
      foreach (var deviation in deviations)
      {
        if (null != deviation && !double.IsNaN(deviation.Maximum.Deviation)
          && (null == largest || deviation.Maximum.Deviation > largest.Maximum.Deviation))
        {
          largest = deviation;
        }
      }
      return largest;
    }

    internal static void PrintMaximumDeviation(BrepFace brepFace, Brep refit, double tol, double maxDev, int sampleCount)
    {
      // Measures the refit against the face with no display and prints the result through
      // PrintLargestDeviation.
      PrintLargestDeviation(maxDev, new[] { SurfaceDeviation(brepFace, refit, tol, null, sampleCount) });
    }

    // Reports the largest deviation the command has computed - the edge distance on
    // the refit curve or the surface distance across the refit face - tagged by
    // where it was found. Silent when neither is known.
    internal static void PrintLargestDeviation(double maxDev, params BrepDeviation[] surfaceDeviations)
    {
      var largest = LargestDeviation(surfaceDeviations);
      double srfDev = largest?.Maximum.Deviation ?? double.NaN;
      if (double.IsNaN(maxDev) && double.IsNaN(srfDev))
        return;

      // Example: an edge deviation of 0.01 and a surface maximum of 0.02 inside the face print
      // "0.02 (interior)". If the surface maximum lies on an edge, or the edge deviation is
      // larger, the tag is "(edge)". largest is non-null whenever surfaceIsLargest holds, because
      // srfDev is not NaN in that case.
      bool surfaceIsLargest = double.IsNaN(maxDev) || srfDev > maxDev;
      bool inInterior = surfaceIsLargest && largest.Maximum.Component.ComponentIndexType != ComponentIndexType.BrepEdge;
      // G6 with the invariant culture gives at most six significant digits and a period as decimal
      // separator, whatever the user's locale.
      string deviation = (surfaceIsLargest ? srfDev : maxDev).ToString("G6", System.Globalization.CultureInfo.InvariantCulture);

      Rhino.RhinoApp.WriteLine(string.Format(inInterior
        ? Rhino.UI.Localization.LocalizeString("Maximum deviation = {0} (interior)", 3245)
        : Rhino.UI.Localization.LocalizeString("Maximum deviation = {0} (edge)", 3247), deviation));
    }

    // Both deviations, tagged by where each was found. Empty when neither deviates
    // measurably, so the prompt carries no extra text.
    private static string DeviationPrompt(double maxDev, double srfDev)
    {
      // NaN values fail these comparisons, so an unmeasured deviation adds no text. Example:
      // maxDev 0.004 with srfDev NaN gives " (edge deviation = 0.004)".
      bool hasDev = maxDev > RhinoMath.SqrtEpsilon;
      bool hasSrf = srfDev > RhinoMath.SqrtEpsilon;
      string dev = maxDev.ToString("G6", System.Globalization.CultureInfo.InvariantCulture);
      string srf = srfDev.ToString("G6", System.Globalization.CultureInfo.InvariantCulture);
      if (hasDev && hasSrf)
        return string.Format(Rhino.UI.Localization.LocalizeString(" (edge deviation = {0}, surface deviation = {1})", 3248), dev, srf);
      if (hasDev)
        return string.Format(Rhino.UI.Localization.LocalizeString(" (edge deviation = {0})", 3249), dev);
      if (hasSrf)
        return string.Format(Rhino.UI.Localization.LocalizeString(" (surface deviation = {0})", 3250), srf);
      return string.Empty;
    }

    #endregion

    #region SplitRefitSrf

    /// <summary>
    /// Refits the surface along a crossing curve on a copy of the face. The copy's degree is raised
    /// first if needed, and the native split refit returns the lower and upper side surfaces, the
    /// new edge curves, the trim and split curves and the fit value. It measures edge and surface
    /// deviation, updates the conduit, and when bRetrim is set, trims single-surface sides with the
    /// face's other edges. It returns the native result, where 0 or less means failure. Every out
    /// value is assigned on every path.
    /// </summary>
    public static int SplitRefitSrf(
      RhinoDoc doc,
      Brep brep1Face,
      Curve curve,
      Vector3d projDir,
      bool isTransposed,
      int nDegree,
      IList<double> knotExtrema,
      bool bBezier,
      bool bMeetCurve,
      DrawSurfaceConduit surfaceConduit,
      out double fit,
      out Curve trimCurve,
      out Curve splitCurve,
      out Surface[] srfLower,
      out Surface[] srfUpper,
      out Curve[] edgeCurves,
      ref double maxDev,
      bool bRetrim,
      out Brep retrimmedLower,
      out Brep retrimmedUpper,
      ref double srfDev,
      out BrepDeviation lowerDeviation,
      out BrepDeviation upperDeviation,
      int facePointCount
      )
    {
      retrimmedLower = null;
      retrimmedUpper = null;
      lowerDeviation = null;
      upperDeviation = null;

      double tol = doc.ModelAbsoluteTolerance;
      maxDev = double.NaN;
      srfDev = double.NaN;

      // Works on a copy of the face so that raising the degree never touches the input brep.
      Brep singleBrep1Face = brep1Face.Faces[0].DuplicateFace(false);
      BrepFace brep1 = singleBrep1Face.Faces[0];
      Surface srf = brep1.UnderlyingSurface();
      // Working direction 1 when transposed, else 0; it chooses which degree to raise.
      int workingDirection = isTransposed == true ? 1 : 0;
      int nDeg = 0;

      if (brep1.HasNurbsForm() != 0)
      {
        NurbsSurface ns = brep1.ToNurbsSurface();
        // Example: a face of degree 3 in U with nDegree 5 is raised to degree 5 in U. An nDegree
        // of 0, as in the first fit, never raises anything.
        if (ns.Degree(workingDirection) < nDegree)
        {
          if (workingDirection == 0)
          {
            ns.IncreaseDegreeU(nDegree);
          }
          else
          {
            ns.IncreaseDegreeV(nDegree);
          }

          // The raised surface is added to the copy, the face is switched to it, and Compact then
          // drops the surface that is no longer used.
          int _index2 = singleBrep1Face.AddSurface(ns);
          if (brep1.ChangeSurface(_index2))
          {
            srf = brep1.UnderlyingSurface();
          }
          singleBrep1Face.Compact();
        }
      }

      // Knots are normalized against srf, which may now be the raised surface.
      List<double> ts = GetKnotVector(srf, !isTransposed, knotExtrema, tol);

      nDeg = 0;
      edgeCurves = null;
      srfUpper = null;
      srfLower = null;

      // The native arrays are disposed at the end of these blocks, so all results are copied out
      // with ToNonConstArray before leaving them.
      using (var clist = new SimpleArrayDouble(ts))
      using (var edgeCurveList = new SimpleArrayCurvePointer())
      {
        using (var interiorSrfList = new SimpleArraySurfacePointer())
        {
          using (var interiorSrfList1 = new SimpleArraySurfacePointer())
          {

            fit = double.NaN;
            IntPtr pTrimCurve = IntPtr.Zero;
            IntPtr pSplitCurve = IntPtr.Zero;
            trimCurve = null;
            splitCurve = null;

            // The native call fills both side-surface lists, the edge curves, the trim and split
            // curve pointers and fit; its return value is the result tested below.
            nDeg = UnsafeNativeMethods.RHC_RhinoSplitRefitSurface(
              Interop.NativeGeometryConstPointer(srf),
              Interop.NativeGeometryConstPointer(curve),
              projDir,
              bMeetCurve,
              clist.ConstPointer(),
              tol,
              bBezier,
              interiorSrfList.NonConstPointer(),
              interiorSrfList1.NonConstPointer(),
              edgeCurveList.NonConstPointer(),
              ref pTrimCurve,
              ref pSplitCurve,
              ref fit
           );

            // If the refit failed or gave no trim curve, the input curve is projected along
            // projDir, or pulled when projDir is zero, so the preview can still show where it
            // meets the surface.
            if (nDeg < 1 || pTrimCurve == IntPtr.Zero)
            {
              pTrimCurve = UnsafeNativeMethods.RHC_RhProjectOrPullCurveToSurface(curve.ConstPointer(), srf.ConstPointer(), projDir, tol);
            }

            if (pTrimCurve != IntPtr.Zero)
            {
              trimCurve = Interop.CreateFromNativePointer(pTrimCurve) as Curve;
            }

            if (pSplitCurve != IntPtr.Zero)
            {
              splitCurve = Interop.CreateFromNativePointer(pSplitCurve) as Curve;
            }
            else
            {
              splitCurve = null;
            }

            // A zero result gives empty arrays rather than nulls, so callers can read Length
            // without a check.
            if (nDeg == 0)
            {
              edgeCurves = new Curve[] { };
              srfLower = new Surface[] { };
              srfUpper = new Surface[] { };
            }
            else
            {
              edgeCurves = edgeCurveList.ToNonConstArray();
              srfLower = interiorSrfList.ToNonConstArray();
              srfUpper = interiorSrfList1.ToNonConstArray();
            }
          }
        }
      }

      Line dummLn = Line.Unset;

      // Edge deviation is the largest distance between the trim curve and the new edge curves; it
      // is measured only after a successful refit.
      if (nDeg > 0 && trimCurve != null && edgeCurves != null)
      {
        maxDev = MaxCurveDeviation(doc, trimCurve, edgeCurves, out dummLn);
      }

      // Surface deviation of each side of the split toward the input face.
      Brep joinedLower = null, joinedUpper = null;
      // Each side is joined into one brep and measured against the input face, with a sample count
      // scaled by its share of the face area.
      if (nDeg > 0)
      {
        joinedLower = JoinSections(tol, srfLower);
        joinedUpper = JoinSections(tol, srfUpper);
        double faceArea = brep1Face.GetArea();
        // The display is used only while the deviation display setting is on; otherwise sides are
        // measured without kept samples.
        DeviationDisplay display = DeviationDisplayEnabled ? surfaceConduit?.m_deviationDisplay : null;
        lowerDeviation = SplitSideDeviation(
          joinedLower, brep1Face, tol, SplitSideSampleCount(joinedLower, faceArea, facePointCount), display);
        upperDeviation = SplitSideDeviation(
          joinedUpper, brep1Face, tol, SplitSideSampleCount(joinedUpper, faceArea, facePointCount), display);
        // srfDev follows the same rule as for trim refits: it is shown only when it exceeds the
        // edge deviation.
        srfDev = ShownSurfaceDeviation(
          maxDev, LargestDeviation(lowerDeviation, upperDeviation)?.Maximum.Deviation ?? double.NaN);
      }

      if (surfaceConduit != null)
      {
        // On success the conduit gets the split sides, the trim curve, both kinds of deviation
        // lines and the analysis results. It is switched off during the update and switched on
        // afterwards.
        if (nDeg > 0)
        {
          surfaceConduit.Enabled = false;
          surfaceConduit.SetSurfaces(srfLower, srfUpper);
          surfaceConduit.SetTrimCurveOnSurface(trimCurve);
          surfaceConduit.SetDevLine(maxDev > RhinoMath.SqrtEpsilon ? dummLn : Line.Unset);
          surfaceConduit.SetSrfDevLines(SurfaceDeviationLines(maxDev, lowerDeviation, upperDeviation));
          var display = surfaceConduit.m_deviationDisplay;
          // Each side's face-ward measure, either of which may be null when that side is missing.
          var sides = new[] { lowerDeviation?.AToB, upperDeviation?.AToB };
          // Edge samples on the seam between the two sides are left out of the
          // analysis.
          HashSet<int> seam = SplitSeamEdges(joinedUpper, joinedLower, tol);
          // Samples in direction 1 that lie on a seam edge are left out; all other samples pass.
          // Example: a sample on upper-side edge 7 is dropped when edge 7 lies on the lower side.
          Func<int, BrepDeviationSample, bool> includeSample = (direction, sample) =>
            1 == direction ? sample.Component.ComponentIndexType != ComponentIndexType.BrepEdge
                           || !seam.Contains(sample.Component.Index) : true;

          // Two display modes. Either the per-side measures toward the face are drawn with the
          // seam filter, or one measure from the face toward both sides joined is computed in a
          // callback.
          if (display.DrawsMeasuresToFace)
            surfaceConduit.SetDeviationSource(() => sides, true, includeSample);
          else
          {
            // Lambdas cannot capture out parameters in C#, so the side arrays are copied into
            // locals for the callback.
            Surface[] lowerSections = srfLower;
            Surface[] upperSections = srfUpper;
            surfaceConduit.SetDeviationSource(() => new[]
            {
              SplitDisplayDeviation(brep1Face, lowerSections, upperSections, tol, display, facePointCount),
            }, false, null);
          }

          surfaceConduit.m_analysis.SetResults(maxDev, LargestDeviation(lowerDeviation, upperDeviation)?.Maximum.Deviation ?? double.NaN, sides, includeSample,
            brep1Face.GetBoundingBox(true).Diagonal.Length);
          surfaceConduit.Enabled = true;
        }
        else
        {
          surfaceConduit.SetDevLine(Line.Unset);
          surfaceConduit.SetSrfDevLines(null);
          surfaceConduit.SetDeviation(null);
          surfaceConduit.m_analysis.SetResults(double.NaN, double.NaN, null, null, double.NaN);
          surfaceConduit.SetSurfaces(null, null);
          surfaceConduit.SetTrimCurveOnSurface(trimCurve);
        }
      }

      // Refit selected trimmed edge of input face with new surface; if input brep
      // face has other trimmed edges they will be retrimmed onto refit surface.

      if (bRetrim == true)
      {
        // Retrimming needs a side that is a single surface, because only srfLower[0] or
        // srfUpper[0] is retrimmed.
        if (srfLower.Length == 1 || srfUpper.Length == 1)
        {
          // Midpoint of the dividing curve, used to pick the retrimmed face lying
          // next to it.
          double t = 0;
          // The dividing curve is the split curve if there is one, then the trim curve, then the
          // input curve. Its point at half the arc length picks which retrimmed piece to keep.
          Curve dividingSrfEdge = splitCurve != null ? splitCurve : trimCurve != null ? trimCurve : curve;
          UnsafeNativeMethods.ON_Curve_GetNormalizedArcLengthPoint(Interop.NativeGeometryConstPointer(dividingSrfEdge), 0.5, ref t, 1e-8, Interval.Unset, true);
          Point3d midPt = dividingSrfEdge.PointAt(t);

          int eCount = brep1.Brep.Edges.Count;
          List<Curve> retrimCurves = new List<Curve>(eCount - 1);

          // Collects the face's other edges as cutters. An edge with any trim on the U-min or
          // U-max side (V-min or V-max when transposed) is skipped; those are the sides the refit
          // replaces.
          for (int i = 0; i < eCount; i++)
          {
            Brep b = brep1.Brep;
            BrepEdge e = b.Edges[i];
            foreach (int tIndex in e.TrimIndices())
            {
              IsoStatus iso_status = b.Trims[tIndex].IsoStatus;
              if (((!isTransposed && (iso_status == IsoStatus.West || iso_status == IsoStatus.East)) || (isTransposed && (iso_status == IsoStatus.South || iso_status == IsoStatus.North))))
              {
                e = null;
                break;
              }
            }

            if (e != null)
            {
              Curve retCurve = e.DuplicateCurve();
              Interval d = retCurve.Domain;
              // Each cutter is extended smoothly at both ends by 1/500 of its length (0.1 for a
              // 50-unit edge), so it reaches across the fitted surface when splitting.
              Curve ext = retCurve.Extend(CurveEnd.Both, retCurve.GetLength(doc.ModelAbsoluteTolerance, d) / 500, CurveExtensionStyle.Smooth);
              // Extend can fail; the unextended copy is used then.
              if (ext != null) retCurve = ext;
              retrimCurves.Add(retCurve);
            }

          }

          if (srfLower.Length == 1)
          {
            doSurfaceRetrimBrep(srfLower[0].ToBrep(), out retrimmedLower);
          }

          if (srfUpper.Length == 1)
          {
            doSurfaceRetrimBrep(srfUpper[0].ToBrep(), out retrimmedUpper);
          }

          // Splits the fitted surface with the other edges of the input face and
          // keeps the piece lying next to the dividing curve.
          void doSurfaceRetrimBrep(Brep fitBrep, out Brep retrimmedBrep)
          {
            // Splits the fitted surface with the collected cutters. If the split fails the fitted
            // brep is returned whole, and if it gives one face that brep is kept.
            BrepFace closestFace = null;
            double closestDistance = double.MaxValue;
            retrimmedBrep = fitBrep;
            Brep splitBrep = fitBrep.Faces[0].Split(retrimCurves, doc.ModelAbsoluteTolerance);
            if (splitBrep != null)
            {
              retrimmedBrep = splitBrep;
              if (splitBrep.Faces.Count > 1)
              {
                // With several pieces, the one whose nearest edge point is closest to the dividing
                // curve's midpoint is kept, as a copy of that face.
                for (int faceIndex = 0; faceIndex < splitBrep.Faces.Count; faceIndex++)
                {
                  Brep faceBrep = splitBrep.Faces[faceIndex].DuplicateFace(false);
                  if (faceBrep != null)
                  {
                    for (int edgeIndex = 0; edgeIndex < faceBrep.Edges.Count; edgeIndex++)
                    {
                      BrepEdge faceEdge = faceBrep.Edges[edgeIndex];
                      // t from the outer scope is reused as scratch here; it was needed only to
                      // compute midPt, which is already fixed.
                      if (faceEdge != null && faceEdge.ClosestPoint(midPt, out t))
                      {
                        double distance = faceEdge.PointAt(t).DistanceTo(midPt);
                        if (distance < closestDistance)
                        {
                          closestFace = splitBrep.Faces[faceIndex];
                          closestDistance = distance;
                        }
                      }
                    }
                  }
                }
                if (closestFace != null && closestFace.HasBrepForm)
                {
                  retrimmedBrep = closestFace.DuplicateFace(false);
                }
              }
            }
          }

        }
      }

      return nDeg;
    }

    #endregion

    #region FitCurve

    /// <summary>
    /// Fits curves to the surface along the input curve's projection without building surfaces. The
    /// copy of the face is degree-raised the same way as in SplitRefitSrf. It returns the fitted
    /// curves, empty on failure, and sets maxDev from them when a conduit is given and both curves
    /// and a trim curve exist.
    /// </summary>
    public static Curve[] FitCurve(
      RhinoDoc doc,
      Brep brep1Face,
      Curve curve,
      Vector3d projDir,
      bool isTransposed,
      int nDegree,
      IList<double> knotExtrema,
      bool bBezier,
      bool bMeetCurve,
      DrawCurveConduit curveConduit,
      out double fit,
      out Curve trimCurve,
      out Curve splitCurve,
      ref double maxDev
     )
    {
      double tol = doc.ModelAbsoluteTolerance;
      maxDev = double.NaN;

      Brep singleBrep1Face = brep1Face.Faces[0].DuplicateFace(false);
      BrepFace brep1 = singleBrep1Face.Faces[0];
      Surface srf = brep1.UnderlyingSurface();
      int workingDirection = isTransposed == true ? 1 : 0;

      if (brep1.HasNurbsForm() != 0)
      {
        NurbsSurface ns = brep1.ToNurbsSurface();
        if (ns.Degree(workingDirection) < nDegree)
        {
          if (workingDirection == 0)
          {
            ns.IncreaseDegreeU(nDegree);
          }
          else
          {
            ns.IncreaseDegreeV(nDegree);
          }

          int _index2 = singleBrep1Face.AddSurface(ns);
          if (brep1.ChangeSurface(_index2))
          {
            srf = brep1.UnderlyingSurface();
          }
          singleBrep1Face.Compact();
        }
      }

      List<double> ts = GetKnotVector(srf, !isTransposed, knotExtrema, tol);
      Curve[] curves;

      using (var clist = new SimpleArrayDouble(ts))
      using (var curveList = new SimpleArrayCurvePointer())
      {
        fit = double.NaN;
        IntPtr pTrimCurve = IntPtr.Zero;
        IntPtr pSplitCurve = IntPtr.Zero;
        trimCurve = null;
        splitCurve = null;

        int nDeg = UnsafeNativeMethods.RHC_RhFitCurveToSurface2(
          Interop.NativeGeometryConstPointer(srf),
          Interop.NativeGeometryConstPointer(curve),
          projDir,
          clist.ConstPointer(),
          tol,
          bBezier,
          curveList.NonConstPointer(),
          ref fit,
          ref pTrimCurve,
          ref pSplitCurve
          );

        // Unlike SplitRefitSrf, the projection or pull fallback depends only on a missing trim
        // curve, not on the native result.
        if (pTrimCurve == IntPtr.Zero)
        {
          pTrimCurve = UnsafeNativeMethods.RHC_RhProjectOrPullCurveToSurface(curve.ConstPointer(), srf.ConstPointer(), projDir, tol);
        }

        if (pTrimCurve != IntPtr.Zero)
        {
          trimCurve = Interop.CreateFromNativePointer(pTrimCurve) as Curve;
        }
        else
        {
          trimCurve = null;
        }

        if (pSplitCurve != IntPtr.Zero)
        {
          splitCurve = Interop.CreateFromNativePointer(pSplitCurve) as Curve;
        }
        else
        {
          splitCurve = null;
        }

        if (nDeg == 0)
        {
          curves = new Curve[] { };
        }
        else
        {
          curves = curveList.ToNonConstArray();
        }

      }

      if (curveConduit != null)
      {
        // Curves and deviation are shown only for a non-empty result. A failed fit clears the
        // deviation line but still shows the projected trim curve when there is one.
        if (curves.Length != 0)
        {
          curveConduit.Enabled = false;
          curveConduit.SetCurves(curves);
          if (trimCurve != null)
          {
            curveConduit.SetTrimCurveOnSurface(trimCurve);
            Line dummLn;
            // maxDev is set only here; when no conduit is given, or the fit is empty, it keeps the
            // NaN set at the start.
            maxDev = MaxCurveDeviation(doc, trimCurve, curves, out dummLn);
            curveConduit.SetDevLine(maxDev > RhinoMath.SqrtEpsilon ? dummLn : Line.Unset);
          }
          else
          {
            curveConduit.SetTrimCurveOnSurface(null);
            curveConduit.SetDevLine(Line.Unset);
          }
          curveConduit.Enabled = true;
        }
        else
        {
          curveConduit.SetDevLine(Line.Unset);
          if (trimCurve != null)
          {
            curveConduit.SetTrimCurveOnSurface(trimCurve);
          }
        }
      }
      return curves;
    }


    #endregion

    #region helper functions

    /// <summary>
    /// Appends, and never clears, one iso curve per parameter in order, so callers clear the list
    /// first to keep curves[k] aligned with knots[k].
    /// </summary>
    internal static void GetKnotExtremaIsoCurves(int dir, NurbsSurface ns, IList<Curve> curves, IList<double> knots)
    {
      int n_knots = knots.Count;
      for (int i = 0; i < n_knots; i++)
      {
        Curve c = ns.IsoCurve(dir, knots[i]);
        curves.Add(c);
      }

    }

    /// <summary>
    /// Makes one entry per knot, or per run of equal knots when multiplicity is above 1, taken with
    /// direction dir. A null entry stands for a knot that should not be drawn, so indices stay
    /// stable for the caller.
    /// </summary>
    internal static void GetKnotIsoCurves(int dir, NurbsSurface ns, IList<Curve> curves, int multiplicity = 1)
    {
      // The knots come from the parameter held constant by an iso curve in direction dir: V knots
      // for dir 0, U knots for dir 1.
      Interval domain = ns.Domain(1 - dir);
      NurbsSurfaceKnotList knot_list = (dir == 0 ? ns.KnotsV : ns.KnotsU);
      int num_knots = knot_list.Count;
      for (int i = 0; i < num_knots; i++)
      {
        double t = knot_list[i];
        int knotMultiplicity = 1;
        if (multiplicity > 1)
        {
          // Runs of knots within ZeroTolerance are merged: i moves to the end of the run and
          // knotMultiplicity counts it. Example: [0,0,0,1,2,2,2] with multiplicity 3 gives runs at
          // 0, 1 and 2 with counts 3, 1 and 3.
          while (i < num_knots - 1)
          {
            if (knot_list[i + 1] - t > RhinoMath.ZeroTolerance)
              break;
            i++;
            knotMultiplicity++;
          }
        }

        // Knots that repeat less than requested, or lie outside the domain, get a null
        // placeholder.
        if (knotMultiplicity < multiplicity || t < domain.Min || t > domain.Max)
        {
          curves.Add(null);
          continue;
        }

        // On a non-periodic surface with more than one span, the domain end knots are skipped
        // because their iso curves are the surface's own boundary.
        if (!ns.IsPeriodic(1 - dir) && ns.SpanCount((1 - dir)) > 1 && (t == domain.Min || t == domain.Max))
        {
          curves.Add(null);
          continue;
        }

        Curve c = ns.IsoCurve(dir, t);
        curves.Add(c);
      }
    }

    #endregion

    #region PickSplitRefitSurfaceStuff

    /// <summary>
    /// Picks a single-loop face, then a curve that the native validity check accepts for that face
    /// with the current projection. It refits the split surface with SplitRefitSrf on every change,
    /// and offers Mode (project or pull), MeetCurve when bAskFoMeetCurve is set, Degree, ShowGrips,
    /// ShowDeviation and knot editing with an optional dialog. On Enter it returns Success with the
    /// chosen degree and knots, leaving grips off. On Cancel it restores the surface's grips.
    /// </summary>
    internal static Result PickSplitRefitSurfaceStuff(
       RhinoDoc doc,
       out Brep faceAsBrep,
       out Curve curve,
       out ObjRef curveRef,
       out ObjRef surfaceRef,
       out Vector3d projDir,
       out int nDegree,
       ref double[] knotExtrema,
       ref bool bBezier,
       ref bool bAskFoMeetCurve,
       ref bool bMeetCurve,
       ref bool bDeleteInput,
       ref bool bUsePullFit,
       ref bool bMidpoints,
       ref bool bShowDeviation,
       DeviationAnalysis analysis,
       DeviationDisplay display,
       string dialogTitle,
       out bool isTransposed,
       out bool bGripsOn)
    {
      nDegree = 0;
      curveRef = surfaceRef = null;
      faceAsBrep = null;
      curve = null;
      bGripsOn = false;

      projDir = Vector3d.Zero;

      Rhino.Input.Custom.OptionToggle occBezierOpt = new Rhino.Input.Custom.OptionToggle(bBezier, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 2131), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 2132));

      // MeetCurve is forced off when it is not offered, so a stale true cannot reach the fit.
      if (!bAskFoMeetCurve)
      {
        bMeetCurve = false;
      }

      Rhino.Input.Custom.OptionToggle occMeetOpt = new Rhino.Input.Custom.OptionToggle(bMeetCurve, Rhino.UI.Localization.LocalizeCommandOptionValue("Off", 2135), Rhino.UI.Localization.LocalizeCommandOptionValue("On", 2136));

      Rhino.Input.Custom.OptionToggle occDivideInputOpt = new Rhino.Input.Custom.OptionToggle(bDeleteInput, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 2131), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 2132));

      Rhino.Input.Custom.OptionToggle occMidpointsOpt = new Rhino.Input.Custom.OptionToggle(bMidpoints, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 2131), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 2132));

      Rhino.Input.Custom.OptionToggle occShowDeviationOpt = new Rhino.Input.Custom.OptionToggle(bShowDeviation, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 2131), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 2132));

      // Receives the fit value from SplitRefitSrf through its out parameter fit.
      double prevMaxDev = 0.0;
      isTransposed = false;
      GetResult rc;
      bool bForceProceed = false;
      Point3d origPt = Point3d.Origin;
      List<double> ts = new List<double>();
      double maxDev = 0.0;
      double srfDev = double.NaN;
      BrepFace brepFace = null;

      Vector3d camDir = Vector3d.Zero;
      bool isHorizontal = false;
      Curve trimCurve = null, splitCurve = null;
      Surface[] srfLower = null, srfUpper = null;
      Brep brepResultLower = null; Brep brepResultUpper = null;
      GetObject go;

      while (true)
      {
        go = new GetObject();
        // Both preselected and postselected surfaces are accepted.
        go.EnablePreSelect(true, true);
        go.SubObjectSelect = true;
        go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select a surface", 2104));
        go.GeometryFilter = Rhino.DocObjects.ObjectType.Surface;

        int occBezierOptionIndex = go.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("CreateBeziers", 2319), ref occBezierOpt);
        int occMeetOptIndex = -1;
        if (bAskFoMeetCurve)
        {
          occMeetOptIndex = go.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("MeetCurve", 2320), ref occMeetOpt);
        }
        int occDivideInputOptIndex = go.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("DeleteInput", 2125), ref occDivideInputOpt);

        // Mode is a plain option whose shown value is the current mode; clicking it flips between
        // Pull and Project instead of cycling through a list.
        int occProjectPullIndex = go.AddOption(Rhino.UI.Localization.LocalizeString("Mode", 4091), bUsePullFit
          ? Rhino.UI.Localization.LocalizeString("Pull", 4090) : Rhino.UI.Localization.LocalizeString("Project", 4089), isHorizontal);
        int occShowDeviationOptIndex = AddShowDeviationOption(go, Rhino.UI.Localization.LocalizeCommandOptionName("ShowDeviation", 3381), ref occShowDeviationOpt);

        rc = go.Get();

        if (rc == Rhino.Input.GetResult.Option)
        {
          if (go.Option().Index == occBezierOptionIndex)
          {
            bBezier = occBezierOpt.CurrentValue;
            continue;
          }

          if (go.Option().Index == occDivideInputOptIndex)
          {
            bDeleteInput = occDivideInputOpt.CurrentValue;
            continue;
          }

          if (go.Option().Index == occProjectPullIndex)
          {
            bUsePullFit = !bUsePullFit;
            isHorizontal = false;
            RhinoApp.WriteLine(bUsePullFit ? Rhino.UI.Localization.LocalizeString("Pull", 4090)
              : Rhino.UI.Localization.LocalizeString("Project", 4089));
            continue;
          }

          if (go.Option().Index == occMeetOptIndex)
          {
            bMeetCurve = occMeetOpt.CurrentValue;
            continue;
          }

          if (go.Option().Index == occShowDeviationOptIndex)
          {
            bShowDeviation = occShowDeviationOpt.CurrentValue;
            continue;
          }

          // Other option clicks only prompt again.
          continue;
        }

        if (rc != Rhino.Input.GetResult.Object || go.ObjectCount != 1)
        {
          return Rhino.Commands.Result.Cancel;
        }

        // Face() is null when the pick is not a face; that cancels the command rather than
        // prompting again.
        brepFace = go.Object(0).Face();
        surfaceRef = go.Object(0);
        bGripsOn = surfaceRef.Object().GripsOn;

        if (brepFace == null)
        {
          return Rhino.Commands.Result.Cancel;
        }

        // The duplicate is what gets fitted and measured, so the document object stays untouched
        // until the caller uses the results.
        faceAsBrep = brepFace.DuplicateFace(false);

        if (faceAsBrep == null)
        {
          return Rhino.Commands.Result.Cancel;
        }

        // Only a face bounded by one loop can be refit; other picks are deselected and the surface
        // prompt repeats.
        if (brepFace.Loops.Count != 1)
        {
          RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Selected Brep cannot have multiple loops.", 2113));
          doc.Objects.Select(go.Object(0), false);
          doc.Views.Redraw();
          continue;
        }

        break;
      }

      // select a curve to refit selected trimmed surface face
      Rhino.Display.RhinoView view = go.Object(0).SelectionView();
      camDir = view != null ? view.ActiveViewport.ConstructionPlane().Normal : doc.Views.ActiveView.ActiveViewport.ConstructionPlane().Normal;
      // A zero vector means pull instead of project for the native calls.
      projDir = bUsePullFit ? Vector3d.Zero : camDir;

      while (true)
      {
        GetObject go_curve = new GetObject();
        // Preselection is turned off for the curve, and the surface stays selected while the curve
        // is picked.
        go_curve.DeselectAllBeforePostSelect = false;
        go_curve.ClearObjects();
        go_curve.EnablePreSelect(false, true);

        // After a curve fails the check, the prompt asks for a different one or an option change.
        if (null == curve)
        {
          go_curve.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select a curve", 2106));
        }
        else
        {
          go_curve.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select a different curve or choose option", 4092));
        }

        go_curve.GeometryFilter = ObjectType.Curve;

        int occBezierOptionIndex = go_curve.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("CreateBeziers", 2317), ref occBezierOpt);
        int occMeetOptIndex = -1;
        if (bAskFoMeetCurve)
        {
          occMeetOptIndex = go_curve.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("MeetCurve", 2318), ref occMeetOpt);
        }
        int occDivideInputOptIndex = go_curve.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("DeleteInput", 2125), ref occDivideInputOpt);
        int occProjectPullIndex = go_curve.AddOption(Rhino.UI.Localization.LocalizeString("Mode", 4093), bUsePullFit
          ? Rhino.UI.Localization.LocalizeString("Pull", 4090) : Rhino.UI.Localization.LocalizeString("Project", 4089), isHorizontal);
        int occShowDeviationOptIndex = AddShowDeviationOption(go_curve, Rhino.UI.Localization.LocalizeCommandOptionName("ShowDeviation", 3532), ref occShowDeviationOpt);

        rc = go_curve.Get();

        if (rc == Rhino.Input.GetResult.Cancel)
        {
          return Rhino.Commands.Result.Cancel;
        }

        if (rc == Rhino.Input.GetResult.Option)
        {
          if (go_curve.Option().Index == occBezierOptionIndex)
          {
            bBezier = occBezierOpt.CurrentValue;
            continue;
          }

          if (go_curve.Option().Index == occDivideInputOptIndex)
          {
            bDeleteInput = occDivideInputOpt.CurrentValue;
            continue;
          }

          if (go_curve.Option().Index == occMeetOptIndex)
          {
            bMeetCurve = occMeetOpt.CurrentValue;
            continue;
          }

          if (go_curve.Option().Index == occShowDeviationOptIndex)
          {
            bShowDeviation = occShowDeviationOpt.CurrentValue;
            continue;
          }

          // Toggling Mode with no curve yet just prompts again. With a curve already chosen,
          // control falls through and checks that curve again under the new mode.
          if (go_curve.Option().Index == occProjectPullIndex)
          {
            isHorizontal = false;
            bUsePullFit = !bUsePullFit;
            RhinoApp.WriteLine(bUsePullFit ? Rhino.UI.Localization.LocalizeString("Pull", 4090) : Rhino.UI.Localization.LocalizeString("Project", 4089));

            if (curve == null)
            {
              continue;
            }
          }
        }

        // A new curve is read when none is held or one was just picked; otherwise, for example
        // after a Mode toggle, the held curve is checked again.
        if (null == curve || rc == Rhino.Input.GetResult.Object)
        {
          if (rc != Rhino.Input.GetResult.Object || go_curve.ObjectCount != 1)
          {
            return Rhino.Commands.Result.Cancel;
          }
          Curve screenCurve = go_curve.Object(0).Curve();

          curveRef = go_curve.Object(0);
          curveRef.Object().Attributes.DrawColor(doc);

          // make a nurbs copy of the input curve.
          curve = screenCurve.ToNurbsCurve();
          if (curve == null)
          {
            return Rhino.Commands.Result.Cancel;
          }
        }

        projDir = bUsePullFit ? Vector3d.Zero : camDir;

        // The native check reports whether the projected curve crosses the face in U or V, and
        // sets isTransposed to the direction found. Only a passing curve leaves the loop.
        if (true == UnsafeNativeMethods.RHC_RhIsRefitTrimValid(Interop.NativeGeometryConstPointer(faceAsBrep.Faces[0]), Interop.NativeGeometryConstPointer(curve), projDir, doc.ModelAbsoluteTolerance, false,
                          origPt, IntPtr.Zero, IntPtr.Zero, ref isTransposed, ref bForceProceed))
        {
          break;
        }

        // A failing curve is deselected so the user can pick another one or change the mode.
        doc.Objects.Select(go_curve.Object(0), false);
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("The input curve does not traverse the entire surface in U or V direction with the current settings.", 4094));
        doc.Views.Redraw();
      }

      // Grips are switched off for the preview; the Cancel path puts back the state recorded at
      // pick time.
      surfaceRef.Object().GripsOn = false;
      bool bGripsOnInput = bGripsOn;
      DrawSurfaceConduit surfaceConduit = new DrawSurfaceConduit(doc, bGripsOnInput, analysis, display);
      surfaceConduit.ShowDeviation(bShowDeviation);

      Curve[] crvs;

      projDir = bUsePullFit ? Vector3d.Zero : camDir;

      // First fit with degree 0, no extra knots and no retrim. The side deviations it returns are
      // kept in lowerDev and upperDev, declared here and reused by every later refit.
      int crvsCount = SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, 0, ts, bBezier, bMeetCurve,
      surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper,
      out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev,
      out BrepDeviation lowerDev, out BrepDeviation upperDev, analysis.FacePointCount);

      // The trim curve is drawn in the selection colour so it stands out from the fitted surfaces.
      surfaceConduit.SetTrimCurveColor(Rhino.ApplicationSettings.AppearanceSettings.SelectedObjectColor);

      surfaceConduit._surfColor = bDeleteInput && surfaceRef != null ? doc.Layers[surfaceRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;

      // A failed first fit only prints a message; the option loop still runs so the user can
      // change settings and refit.
      if (0 >= crvsCount)
      {
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4095));
      }
      doc.Views.Redraw();

      using (DeviationDialog dialog = dialogTitle != null
        ? new DeviationDialog(doc, dialogTitle, analysis, display, true, bAskFoMeetCurve) : null)
      {

        List<Curve> iso_curves = new List<Curve>();

        // 1 when transposed, else 0; it picks the face degree, the knot list and the picked
        // parameter used below.
        int workingDirection = isTransposed == true ? 1 : 0;
        Dictionary<int, List<List<double>>> dToListList = new Dictionary<int, List<List<double>>>();
        List<List<double>> useThisList = new List<List<double>>();

        // The original face's degree in the working direction is the starting degree and the
        // Degree option's minimum.
        nDegree = brepFace.Degree(workingDirection);
        dToListList.Add(nDegree, useThisList);

        int minimumDegree = nDegree;
        int blending_degree = minimumDegree;

        Rhino.Input.Custom.OptionInteger occDegreeOpt = new Rhino.Input.Custom.OptionInteger(minimumDegree, minimumDegree, 31);
        Rhino.Input.Custom.OptionToggle occShowGripsOpt = new Rhino.Input.Custom.OptionToggle(bGripsOnInput, Rhino.UI.Localization.LocalizeCommandOptionValue("Off", 2135), Rhino.UI.Localization.LocalizeCommandOptionValue("On", 2136));

        FitRequest dlgRequest = new FitRequest();
        while (true)
        {
          // Cleared on each pass and rebuilt from ts whenever knot editing is entered.
          iso_curves.Clear();
          GetOption go_opt = new GetOption();
          go_opt.AcceptNothing(true);

          string pressEnterMsg = Rhino.UI.Localization.LocalizeString("Press Enter when done", 2299) + DeviationPrompt(maxDev, srfDev);
          go_opt.SetCommandPrompt(pressEnterMsg);

          int occBezierOptionIndex = go_opt.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("CreateBeziers", 2321), ref occBezierOpt);
          int occDivideInputOptIndex = go_opt.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("DeleteInput", 2125), ref occDivideInputOpt);
          int occProjectPullIndex = go_opt.AddOption(Rhino.UI.Localization.LocalizeString("Mode", 4096), bUsePullFit
            ? Rhino.UI.Localization.LocalizeString("Pull", 4090) : Rhino.UI.Localization.LocalizeString("Project", 4089), isHorizontal);
          int occShowGripsOptIndex = go_opt.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("ShowGrips", 2562), ref occShowGripsOpt);
          int occShowDeviationOptIndex2 = AddShowDeviationOption(go_opt, Rhino.UI.Localization.LocalizeCommandOptionName("ShowDeviation", 3533), ref occShowDeviationOpt);
          int occDegreeOptIndex = -1;
          if (brepFace.UnderlyingSurface().HasNurbsForm() != 0)
          {
            occDegreeOptIndex = go_opt.AddOptionInteger(Rhino.UI.Localization.LocalizeCommandOptionName("Degree", 2007), ref occDegreeOpt);
          }
          int occMeetOptIndex = -1;
          if (bAskFoMeetCurve)
          {
            occMeetOptIndex = go_opt.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("MeetCurve", 2322), ref occMeetOpt);
          }
          int occMinimizeKnotsOptIndex = go_opt.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("EditKnots", 2323));

          // Same dialog handling as in the trim-edge version: a waiting request skips the prompt,
          // and a Cancel from Get is checked for a request before it counts as a real cancel.
          bool dlgRequested = dialog != null && dialog.TakeReadyRequest(out dlgRequest);
          if (dlgRequested)
          {
            rc = Rhino.Input.GetResult.Cancel;
          }
          else
          {
            if (dialog != null) dialog.ShowOptions(new FitOptions
            {
              Degree = occDegreeOptIndex < 0 ? (int?)null : blending_degree,
              MinimumDegree = minimumDegree,
              CreateBeziers = occBezierOpt.CurrentValue,
              MeetCurve = !bAskFoMeetCurve ? (bool?)null : occMeetOpt.CurrentValue,
              PullFit = bUsePullFit,
              DeleteInput = occDivideInputOpt.CurrentValue,
              ShowGrips = occShowGripsOpt.CurrentValue,
              ShowDeviation = occShowDeviationOpt.CurrentValue,
              EditKnots = false,
            });

            rc = go_opt.Get();
            dlgRequested = rc == Rhino.Input.GetResult.Cancel && dialog != null && dialog.TakeRequest(out dlgRequest);
          }

          int i = rc == Rhino.Input.GetResult.Option ? go_opt.Option().Index : -1;
          if (dlgRequested)
          {
            // Measure refits with the current settings and keeps the option loop running.
            if (dlgRequest.Control == FitControl.Measure) { SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount); doc.Views.Redraw(); continue; }
            // PullFit maps to the Mode option only when the requested state differs, because the
            // Mode branch flips the mode rather than setting it.
            i = dlgRequest.Control == FitControl.Degree ? (dlgRequest.Integer != blending_degree ? RequestedOption(occDegreeOptIndex, occDegreeOpt, dlgRequest.Integer) : -1) : dlgRequest.Control == FitControl.CreateBeziers ? RequestedOption(occBezierOptionIndex, occBezierOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.MeetCurve ? RequestedOption(occMeetOptIndex, occMeetOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.PullFit ? (dlgRequest.Toggle != bUsePullFit ? occProjectPullIndex : -1) : dlgRequest.Control == FitControl.DeleteInput ? RequestedOption(occDivideInputOptIndex, occDivideInputOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.ShowGrips ? RequestedOption(occShowGripsOptIndex, occShowGripsOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.EditKnots && dlgRequest.Toggle ? occMinimizeKnotsOptIndex : -1;
            if (i < 0) continue;
          }

          if (i < 0)
          {
            break;
          }

          // CreateBeziers and MeetCurve both only change inputs to the fit, so one branch copies
          // both option values and refits. A missing MeetCurve option has index -1, which never
          // equals a real index.
          if (i == occBezierOptionIndex || i == occMeetOptIndex)
          {
            bBezier = occBezierOpt.CurrentValue;
            bMeetCurve = occMeetOpt.CurrentValue;

            if (SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount) <= 0)
            {
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 3251));
            }
            doc.Views.Redraw();
          }

          else if (i == occDivideInputOptIndex)
          {
            bDeleteInput = occDivideInputOpt.CurrentValue;
            surfaceConduit._surfColor = bDeleteInput && surfaceRef != null ? doc.Layers[surfaceRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;
            doc.Views.Redraw();
          }

          else if (i == occProjectPullIndex)
          {
            // Mode flips projecting and pulling, recomputes projDir from the saved
            // construction-plane normal, and refits.
            bUsePullFit = !bUsePullFit;
            isHorizontal = false;
            RhinoApp.WriteLine(bUsePullFit ? Rhino.UI.Localization.LocalizeString("Pull", 4090) : Rhino.UI.Localization.LocalizeString("Project", 4089));
            projDir = bUsePullFit ? Vector3d.Zero : camDir;

            if (SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount) <= 0)
            {
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4097));
            }

            doc.Views.Redraw();
          }

          else if (i == occShowGripsOptIndex)
          {
            bGripsOnInput = occShowGripsOpt.CurrentValue;

            surfaceConduit.m_bGripsOn = bGripsOnInput;
            doc.Views.Redraw();
          }

          else if (i == occShowDeviationOptIndex2)
          {
            bShowDeviation = occShowDeviationOpt.CurrentValue;
            surfaceConduit.ShowDeviation(bShowDeviation);
            doc.Views.Redraw();
          }

          else if (i == occDegreeOptIndex)
          {
            // Degree handling matches the trim-edge version: the knots are saved on the old
            // degree's stack, the new degree's latest snapshot is restored if there is one, and a
            // first visit starts with no extra knots.
            if (occDegreeOpt.CurrentValue >= nDegree)
            {
              blending_degree = occDegreeOpt.CurrentValue;
            }

            useThisList.Add(new List<double>(ts));

            if (dToListList.TryGetValue(blending_degree, out useThisList))
            {
              if (useThisList.Count > 0)
              {
                ts = useThisList[useThisList.Count - 1];
                useThisList.RemoveAt(useThisList.Count - 1);
                projDir = bUsePullFit ? Vector3d.Zero : camDir;

                if (SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount) <= 0)
                {
                  RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4098));
                }

                doc.Views.Redraw();
              }
            }
            else
            {
              useThisList = new List<List<double>>();
              blending_degree = occDegreeOpt.CurrentValue;
              dToListList.Add(blending_degree, useThisList);
              ts.Clear();
              projDir = bUsePullFit ? Vector3d.Zero : camDir;
              if (SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount) <= 0)
              {
                RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4099));
              }

              doc.Views.Redraw();
            }
          }

          else if (i == occMinimizeKnotsOptIndex)
          {
            // Knot editing uses a NURBS copy of the duplicated face. SplitRefitSrf raises the
            // degree on its own duplicate, so this copy keeps the face's original knots.
            NurbsSurface ns = faceAsBrep.Faces[0].ToNurbsSurface();
            bool bMid = bMidpoints;
            // iso_curves[k] is the iso curve at ts[k]; each edit below keeps them aligned by
            // index.
            GetKnotExtremaIsoCurves(1 - workingDirection, ns, iso_curves, ts);

            Color surfaceColorInput = bDeleteInput && surfaceRef != null ? doc.Layers[surfaceRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;

            GetInsertKnotSurfacePoint get_point_on_srf = new GetInsertKnotSurfacePoint(ns, iso_curves, ts, () => false, () => bMid, 1 - workingDirection, surfaceColorInput);
            SurfaceKnotDraw surfaceKnotDraw = new SurfaceKnotDraw(() => get_point_on_srf.ClosestCurve, iso_curves, 1 - workingDirection, surfaceColorInput, () => bMid, ns);

            for (; ; )
            {
              get_point_on_srf.ClearCommandOptions();
              get_point_on_srf.SetCursor(Rhino.UI.CursorStyle.Default);

              int occBezierOptionIndex1 = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("CreateBeziers", 2313), ref occBezierOpt);
              int occMeetOptIndex1 = -1;
              if (bAskFoMeetCurve)
              {
                occMeetOptIndex1 = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("MeetCurve", 2324), ref occMeetOpt);
              }
              int occDivideInputOptIndex1 = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("DeleteInput", 2125), ref occDivideInputOpt);
              int occProjectPullIndex1 = get_point_on_srf.AddOption(Rhino.UI.Localization.LocalizeString("Mode", 4100), bUsePullFit
                ? Rhino.UI.Localization.LocalizeString("Pull", 4090) : Rhino.UI.Localization.LocalizeString("Project", 4089), isHorizontal);
              int occShowGripsOptIndex1 = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("ShowGrips", 2563), ref occShowGripsOpt);
              int occMidpointsOptIndex = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("Midpoints", 2325), ref occMidpointsOpt);
              int occShowDeviationOptIndex3 = AddShowDeviationOption(get_point_on_srf, Rhino.UI.Localization.LocalizeCommandOptionName("ShowDeviation", 3534), ref occShowDeviationOpt);
              int occAutomaticOptIndex = get_point_on_srf.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Automatic", 2511));

              pressEnterMsg = Rhino.Runtime.HostUtils.RunningOnWindows
                ? Rhino.UI.Localization.LocalizeString("Point on surface to add knot. Hold Ctrl to remove knot. Press Enter when done", 2301)
                : Rhino.UI.Localization.LocalizeString("Point on surface to add knot. Hold CMD to remove knot. Press Enter when done", 2302);
              pressEnterMsg += DeviationPrompt(maxDev, srfDev);
              get_point_on_srf.SetCommandPrompt(pressEnterMsg);

              get_point_on_srf.AcceptUndo(useThisList.Count > 0);
              get_point_on_srf.Constrain(ns, false);
              get_point_on_srf.AcceptNothing(true);

              surfaceKnotDraw.Enabled = false;
              surfaceConduit.Enabled = false;
              get_point_on_srf.UpdateConstructionPoints(ts); //update the points because m_closest_curve may have changed
              surfaceKnotDraw.SetPoints(get_point_on_srf.GetConstructionPoints());
              surfaceKnotDraw.Enabled = true;
              surfaceConduit.Enabled = true;

              doc.Views.Redraw();

              dlgRequested = dialog != null && dialog.TakeReadyRequest(out dlgRequest);
              if (dlgRequested)
              {
                rc = Rhino.Input.GetResult.Cancel;
              }
              else
              {
                if (dialog != null) dialog.ShowOptions(new FitOptions
                {
                  MinimumDegree = minimumDegree,
                  CreateBeziers = occBezierOpt.CurrentValue,
                  MeetCurve = !bAskFoMeetCurve ? (bool?)null : occMeetOpt.CurrentValue,
                  PullFit = bUsePullFit,
                  DeleteInput = occDivideInputOpt.CurrentValue,
                  ShowGrips = occShowGripsOpt.CurrentValue,
                  ShowDeviation = occShowDeviationOpt.CurrentValue,
                  EditKnots = true,
                  Midpoints = occMidpointsOpt.CurrentValue,
                  CanUndo = useThisList.Count > 0,
                });
                rc = get_point_on_srf.Get();
                dlgRequested = rc == Rhino.Input.GetResult.Cancel && dialog != null && dialog.TakeRequest(out dlgRequest);
              }

              i = rc == Rhino.Input.GetResult.Option ? get_point_on_srf.Option().Index : -1;
              bool dlgUndo = rc == Rhino.Input.GetResult.Undo;
              if (dlgRequested)
              {
                if (dlgRequest.Control == FitControl.Measure) { SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount); doc.Views.Redraw(); continue; }
                // Switching EditKnots off in the dialog returns from knot editing to the option
                // prompt.
                if (dlgRequest.Control == FitControl.EditKnots && !dlgRequest.Toggle) { break; }
                dlgUndo = dlgRequest.Control == FitControl.Undo;
                // PullFit maps to this prompt's Mode option only when the requested state differs,
                // for the same reason as in the option loop.
                i = dlgRequest.Control == FitControl.CreateBeziers ? RequestedOption(occBezierOptionIndex1, occBezierOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.MeetCurve ? RequestedOption(occMeetOptIndex1, occMeetOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.PullFit ? (dlgRequest.Toggle != bUsePullFit ? occProjectPullIndex1 : -1) : dlgRequest.Control == FitControl.DeleteInput ? RequestedOption(occDivideInputOptIndex1, occDivideInputOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.ShowGrips ? RequestedOption(occShowGripsOptIndex1, occShowGripsOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.Midpoints ? RequestedOption(occMidpointsOptIndex, occMidpointsOpt, dlgRequest.Toggle) : dlgRequest.Control == FitControl.AddKnots ? occAutomaticOptIndex : -1;
                if (i < 0 && !dlgUndo) continue;
              }
              int closest_curve_index = get_point_on_srf.ClosestCurve;

              if (i >= 0)
              {
                if (i == occMidpointsOptIndex)
                {
                  bMid = bMidpoints = occMidpointsOpt.CurrentValue;
                  continue;
                }

                // Same combined Bezier and MeetCurve branch as the option loop, using this
                // prompt's indices.
                if (i == occBezierOptionIndex1 || i == occMeetOptIndex1)
                {
                  bBezier = occBezierOpt.CurrentValue;
                  bMeetCurve = occMeetOpt.CurrentValue;
                  if (SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount) <= 0)
                  {
                    RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 3252));
                  }

                  doc.Views.Redraw();
                }
                else if (i == occDivideInputOptIndex1)
                {
                  bDeleteInput = occDivideInputOpt.CurrentValue;
                  surfaceConduit._surfColor = bDeleteInput && surfaceRef != null ? doc.Layers[surfaceRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;
                  doc.Views.Redraw();
                }
                else if (i == occProjectPullIndex1)
                {
                  bUsePullFit = !bUsePullFit;
                  isHorizontal = false;
                  RhinoApp.WriteLine(bUsePullFit ? Rhino.UI.Localization.LocalizeString("Pull", 4090) : Rhino.UI.Localization.LocalizeString("Project", 4089));
                  projDir = bUsePullFit ? Vector3d.Zero : camDir;

                  if (SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount) <= 0)
                  {
                    RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4101));
                  }

                  doc.Views.Redraw();
                }
                else if (i == occShowGripsOptIndex1)
                {
                  bGripsOnInput = occShowGripsOpt.CurrentValue;

                  surfaceConduit.m_bGripsOn = bGripsOnInput;
                  doc.Views.Redraw();
                }
                else if (i == occShowDeviationOptIndex3)
                {
                  bShowDeviation = occShowDeviationOpt.CurrentValue;
                  surfaceConduit.ShowDeviation(bShowDeviation);
                  doc.Views.Redraw();
                }
                else if (i == occAutomaticOptIndex)
                {
                  // Automatic knots: the midpoints of distinct neighbouring values in the merged,
                  // sorted list of surface knots and ts are added, with one undo snapshot for the
                  // whole batch.
                  List<double> all_double = (workingDirection == 1 ? ns.KnotsV : ns.KnotsU).ToList();
                  all_double.AddRange(ts);
                  all_double.Sort();

                  List<double> new_iso = new List<double>(all_double.Count);

                  for (int j = 1; j < all_double.Count; j++)
                  {
                    if (Math.Abs(all_double[j - 1] - all_double[j]) > RhinoMath.SqrtEpsilon)
                      new_iso.Add((all_double[j - 1] + all_double[j]) / 2.0);
                  }

                  if (new_iso.Count > 0)
                  {
                    useThisList.Add(new List<double>(ts));
                    for (int j = 0; j < new_iso.Count; j++)
                    {
                      if (ts.Count == 0)
                      {
                        ts.Add(new_iso[j]);
                        iso_curves.Add(ns.IsoCurve(1 - workingDirection, new_iso[j]));
                      }
                      else if (new_iso[j] < ts[0] && Math.Abs(new_iso[j] - ts[0]) > RhinoMath.SqrtEpsilon)
                      {
                        ts.Insert(0, new_iso[j]);
                        Curve sideCrv = ns.IsoCurve(1 - workingDirection, new_iso[j]);
                        iso_curves.Insert(0, sideCrv);
                      }
                      else if (new_iso[j] > ts[ts.Count - 1] && Math.Abs(new_iso[j] - ts[ts.Count - 1]) > RhinoMath.SqrtEpsilon)
                      {
                        ts.Insert(ts.Count, new_iso[j]);
                        Curve sideCrv = ns.IsoCurve(1 - workingDirection, new_iso[j]);
                        iso_curves.Insert(iso_curves.Count, sideCrv);
                      }
                      else
                      {
                        for (int k = 0; k < ts.Count - 1; k++)
                        {
                          if (Math.Abs(new_iso[j] - ts[k]) < RhinoMath.SqrtEpsilon)
                          {
                            break;
                          }
                          else if (new_iso[j] > ts[k] && new_iso[j] < ts[k + 1] && Math.Abs(new_iso[j] - ts[k]) > RhinoMath.SqrtEpsilon && Math.Abs(new_iso[j] - ts[k + 1]) > RhinoMath.SqrtEpsilon)
                          {
                            ts.Insert(k + 1, new_iso[j]);
                            Curve sideCrv = ns.IsoCurve(1 - workingDirection, new_iso[j]);
                            iso_curves.Insert(k + 1, sideCrv);
                            break;
                          }
                        }
                      }
                    }

                    projDir = bUsePullFit ? Vector3d.Zero : camDir;

                    if (SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount) <= 0)
                    {
                      RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4102));
                    }

                    doc.Views.Redraw();
                  }
                }
              }
              else if (rc == Rhino.Input.GetResult.Point && closest_curve_index >= 0)
              {
                useThisList.Add(new List<double>(ts));
                ts.RemoveAt(closest_curve_index);
                iso_curves.RemoveAt(closest_curve_index);
                projDir = bUsePullFit ? Vector3d.Zero : camDir;

                if (SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount) <= 0)
                {
                  RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4103));
                }

                doc.Views.Redraw();
              }
              else if (rc == Rhino.Input.GetResult.Point)
              {
                double s = 0.0, t = 0.0;
                // The parameters come from the constrained pick, otherwise from the closest point
                // on the NURBS copy; if both fail, knot editing ends.
                if (get_point_on_srf.PointOnSurface(out s, out t) != null || ns.ClosestPoint(get_point_on_srf.Point(), out s, out t))
                {
                  bool bRepeat = false, bKnotAdded = false;
                  NurbsSurfaceKnotList Shared_knots = (workingDirection == 1 ? ns.KnotsV : ns.KnotsU);
                  // The picked parameter in the working direction; duplicates of surface knots or
                  // of existing ts entries within SqrtEpsilon are rejected below.
                  double knotT = (workingDirection == 1 ? t : s);

                  for (int j = 0; j < Shared_knots.Count; j++)
                  {
                    if (Math.Abs(knotT - Shared_knots[j]) < RhinoMath.SqrtEpsilon)
                    {
                      bRepeat = true;
                      break;
                    }
                  }

                  if (bRepeat)
                  {
                    continue;
                  }
                  else
                  {
                    if (ts.Count == 0)
                    {
                      useThisList.Add(new List<double>(ts));
                      ts.Add(knotT);
                      iso_curves.Add(ns.IsoCurve(1 - workingDirection, knotT));
                      bKnotAdded = true;
                    }
                    else
                    {
                      if (knotT < ts[0] && Math.Abs(knotT - ts[0]) > RhinoMath.SqrtEpsilon)
                      {
                        useThisList.Add(new List<double>(ts));
                        ts.Insert(0, knotT);
                        Curve sendCrv = ns.IsoCurve((1 - workingDirection), knotT);
                        iso_curves.Insert(0, sendCrv);
                        bKnotAdded = true;
                      }
                      else if (knotT > ts[ts.Count - 1] && Math.Abs(knotT - ts[ts.Count - 1]) > RhinoMath.SqrtEpsilon)
                      {
                        useThisList.Add(new List<double>(ts));
                        ts.Insert(ts.Count, knotT);
                        Curve sendCrv = ns.IsoCurve((1 - workingDirection), knotT);
                        iso_curves.Insert(iso_curves.Count, sendCrv);
                        bKnotAdded = true;
                      }
                      else
                      {
                        for (int j = 0; j < ts.Count - 1; j++)
                        {
                          if (Math.Abs(knotT - ts[j]) < RhinoMath.SqrtEpsilon)
                          {
                            bRepeat = true;
                            break;
                          }
                          else if (knotT > ts[j] && knotT < ts[j + 1] && Math.Abs(knotT - ts[j]) > RhinoMath.SqrtEpsilon && Math.Abs(knotT - ts[j + 1]) > RhinoMath.SqrtEpsilon)
                          {
                            useThisList.Add(new List<double>(ts));
                            ts.Insert(j + 1, knotT);
                            Curve sendCrv = ns.IsoCurve((1 - workingDirection), knotT);
                            iso_curves.Insert(j + 1, sendCrv);
                            bKnotAdded = true;
                            break;
                          }
                        }
                      }
                      if (bRepeat)
                      {
                        continue;
                      }
                    }

                    if (!bKnotAdded)
                    {
                      continue;
                    }

                    projDir = bUsePullFit ? Vector3d.Zero : camDir;

                    if (SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount) <= 0)
                    {
                      RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4104));
                    }

                    doc.Views.Redraw();
                  }
                }
                else
                {
                  break;
                }
              }
              else if (dlgUndo)
              {
                if (useThisList.Count > 0)
                {
                  // Undo restores the whole previous ts and rebuilds iso_curves from it, then
                  // refits.
                  ts = useThisList[useThisList.Count - 1];
                  useThisList.RemoveAt(useThisList.Count - 1);
                  surfaceKnotDraw.Enabled = false;
                  iso_curves.Clear();
                  GetKnotExtremaIsoCurves(1 - workingDirection, ns, iso_curves, ts);
                  surfaceKnotDraw.Enabled = true;

                  projDir = bUsePullFit ? Vector3d.Zero : camDir;

                  if (SplitRefitSrf(doc, faceAsBrep, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, surfaceConduit, out prevMaxDev, out trimCurve, out splitCurve, out srfLower, out srfUpper, out crvs, ref maxDev, false, out brepResultLower, out brepResultUpper, ref srfDev, out lowerDev, out upperDev, analysis.FacePointCount) <= 0)
                  {
                    RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4105));
                  }

                  doc.Views.Redraw();
                }
              }
              else
              {
                break;
              }
            }
            surfaceKnotDraw.Enabled = false;
            if (dialog != null)
            {
              // Accept or cancel from the dialog ends the option loop too; any other exit from
              // knot editing returns to the option prompt.
              if (dialog.AcceptRequested && rc == Rhino.Input.GetResult.Nothing) break;
              if (dialog.CancelRequested && rc == Rhino.Input.GetResult.Cancel) break;
            }
          }

          else
          {
            break;
          }
        }

        surfaceConduit.Enabled = false;

        // exit with option values
        knotExtrema = ts.ToArray();
        // Other flags were already written back in their option branches; bBezier is read from the
        // option once more to pick up a dialog change.
        bBezier = occBezierOpt.CurrentValue;
        if (Rhino.Input.GetResult.Cancel == rc)
        {
          surfaceRef.Object().GripsOn = bGripsOn;
          return Rhino.Commands.Result.Cancel;
        }

        // On Success the grips stay off and nDegree is the degree of the last refit.
        nDegree = blending_degree;

        return Rhino.Commands.Result.Success;
      }
    }

    #endregion


    #region PickFitCurveStuff
    /// <summary>
    /// Picks a curve first, then a face, and previews the fitted curves with FitCurve. There is no
    /// dialog and no surface-deviation display. The option loop offers CreateBeziers, DeleteInput,
    /// Mode, Degree and knot editing with Undo, and its Enter and Cancel handling follows the
    /// surface version.
    /// </summary>
    internal static Result PickFitCurveStuff(
     RhinoDoc doc,
     out Brep brep1Face,
     out Curve curve,
     out ObjRef curveRef,
     out Vector3d projDir,
     out int nDegree,
     ref double[] knotExtrema,
     ref bool bBezier,
     ref bool bAskFoMeetCurve,
     ref bool bMeetCurve,
     ref bool bDeleteInput,
     ref bool bUsePullFit,
     ref bool bMidpoints,
     out bool isTransposed
     )
    {

      nDegree = 0;
      curveRef = null;
      brep1Face = null;
      // MeetCurve starts off here whatever the caller passed, so the fit starts without it.
      bMeetCurve = false;
      curve = null;
      projDir = Vector3d.Zero;

      Rhino.Input.Custom.OptionToggle occBezierOpt = new Rhino.Input.Custom.OptionToggle(bBezier, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 2131), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 2132));

      Rhino.Input.Custom.OptionToggle occMeetOpt = new Rhino.Input.Custom.OptionToggle(bMeetCurve, Rhino.UI.Localization.LocalizeCommandOptionValue("Off", 2135), Rhino.UI.Localization.LocalizeCommandOptionValue("On", 2136));

      Rhino.Input.Custom.OptionToggle occDivideInputOpt = new Rhino.Input.Custom.OptionToggle(bDeleteInput, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 2131), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 2132));

      Rhino.Input.Custom.OptionToggle occMidpointsOpt = new Rhino.Input.Custom.OptionToggle(bMidpoints, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 2131), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 2132));

      double prevMaxDev = 0;
      isTransposed = false;
      GetResult rc;
      bool bForceProceed = false;
      Point3d origPt = Point3d.Origin;
      List<double> ts = new List<double>();
      double maxDev = 0;
      BrepFace brepFace = null;
      Vector3d camDir = Vector3d.Zero;
      bool isHorizontal = false;
      Curve trimCurve, splitCurve;

      GetObject go;
      while (true)
      {
        go = new GetObject();
        // The curve pick accepts preselection, and an existing selection is kept during
        // postselection.
        go.DeselectAllBeforePostSelect = false;
        go.ClearObjects();
        go.EnablePreSelect(true, true);
        go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select a curve", 2106));
        go.GeometryFilter = ObjectType.Curve;

        int occBezierOptionIndex = go.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("CreateBeziers", 2326), ref occBezierOpt);
        int occDivideInputOptIndex = go.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("DeleteInput", 2125), ref occDivideInputOpt);
        int occProjectPullIndex = go.AddOption(Rhino.UI.Localization.LocalizeString("Mode", 4108), bUsePullFit
          ? Rhino.UI.Localization.LocalizeString("Pull", 4107) : Rhino.UI.Localization.LocalizeString("Project", 4106), isHorizontal);
        if (bAskFoMeetCurve)
        {
          go.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("MeetCurve", 2127), ref occMeetOpt);
        }
        rc = go.Get();

        if (rc == Rhino.Input.GetResult.Cancel)
        {
          return Rhino.Commands.Result.Cancel;
        }

        if (rc == Rhino.Input.GetResult.Option)
        {
          if (go.Option().Index == occBezierOptionIndex)
          {
            bBezier = occBezierOpt.CurrentValue;
            continue;
          }

          if (go.Option().Index == occDivideInputOptIndex)
          {
            bDeleteInput = occDivideInputOpt.CurrentValue;
            continue;
          }

          if (go.Option().Index == occProjectPullIndex)
          {
            isHorizontal = false;
            bUsePullFit = !bUsePullFit;
            RhinoApp.WriteLine(bUsePullFit ? Rhino.UI.Localization.LocalizeString("Pull", 4107) : Rhino.UI.Localization.LocalizeString("Project", 4106));
            continue;
          }

          // Option clicks prompt again; any other result leaves the loop and is checked right
          // after it.
          continue;
        }

        break;
      }

      if (rc != Rhino.Input.GetResult.Object || go.ObjectCount != 1)
      {
        return Rhino.Commands.Result.Cancel;
      }

      Curve screenCurve = go.Object(0).Curve();
      curveRef = go.Object(0);
      curveRef.Object().Attributes.DrawColor(doc);

      // make a nurbs copy of the input curve.
      curve = screenCurve.ToNurbsCurve();
      if (curve == null)
      {
        return Rhino.Commands.Result.Cancel;
      }

      GetObject go2;
      while (true)
      {
        go2 = new GetObject();
        go2.EnablePreSelect(false, true);
        go2.DeselectAllBeforePostSelect = false;
        // Subobject selection lets a single face of a polysurface be picked.
        go2.SubObjectSelect = true;
        go2.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select a surface", 2104));
        go2.GeometryFilter = ObjectType.Surface;

        int occBezierOptionIndex = go2.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("CreateBeziers", 2327), ref occBezierOpt);
        int occDivideInputOptIndex =go2.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("DeleteInput", 2125), ref occDivideInputOpt);
        int occProjectPullIndex = go2.AddOption(Rhino.UI.Localization.LocalizeString("Mode", 4109), bUsePullFit
          ? Rhino.UI.Localization.LocalizeString("Pull", 4107) : Rhino.UI.Localization.LocalizeString("Project", 4106), isHorizontal);
        if (bAskFoMeetCurve)
        {
          go2.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("MeetCurve", 2123), ref occMeetOpt);
        }

        rc = go2.Get();

        if (rc == Rhino.Input.GetResult.Cancel)
        {
          return Rhino.Commands.Result.Cancel;
        }

        if (rc == Rhino.Input.GetResult.Option)
        {
          if (go2.Option().Index == occBezierOptionIndex)
          {
            bBezier = occBezierOpt.CurrentValue;
            continue;
          }

          if (go2.Option().Index == occDivideInputOptIndex)
          {
            bDeleteInput = occDivideInputOpt.CurrentValue;
            continue;
          }

          if (go2.Option().Index == occProjectPullIndex)
          {
            isHorizontal = false;
            bUsePullFit = !bUsePullFit;
            RhinoApp.WriteLine(bUsePullFit ? Rhino.UI.Localization.LocalizeString("Pull", 4107) : Rhino.UI.Localization.LocalizeString("Project", 4106));
            continue;
          }

          continue;
        }

        break;
      }
      // Only one picked object continues; everything else, including Enter, cancels.
      if (rc != Rhino.Input.GetResult.Object || go2.ObjectCount != 1)
      {
        return Rhino.Commands.Result.Cancel;
      }

      brepFace = go2.Object(0).Face();

      if (brepFace == null)
      {
        return Rhino.Commands.Result.Cancel;
      }

      brep1Face = brepFace.DuplicateFace(false);
      if (brep1Face == null)
      {
        return Rhino.Commands.Result.Cancel;
      }
      // The projection direction comes from the construction plane of the view where the surface
      // was picked, falling back to the active view.
      Rhino.Display.RhinoView view = go2.Object(0).SelectionView();
      camDir = view != null ? view.ActiveViewport.ConstructionPlane().Normal : doc.Views.ActiveView.ActiveViewport.ConstructionPlane().Normal;

      projDir = bUsePullFit ? Vector3d.Zero : camDir;
      // Here a failed validity check only prints a warning; isTransposed keeps whatever the check
      // left and the fit is still attempted.
      if (false == UnsafeNativeMethods.RHC_RhIsRefitTrimValid(Interop.NativeGeometryConstPointer(brep1Face.Faces[0]), Interop.NativeGeometryConstPointer(curve), projDir, doc.ModelAbsoluteTolerance, false,
                      origPt, IntPtr.Zero, IntPtr.Zero, ref isTransposed, ref bForceProceed))
      {
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("The input curve does not traverse the entire surface in U or V direction with the current settings.", 4110));
      }

      brepFace = brep1Face.Faces[0];
      DrawCurveConduit curveConduit = new DrawCurveConduit(doc);
      // The preview colour follows the curve's layer when DeleteInput is on, otherwise the current
      // layer.
      curveConduit._curveColor = bDeleteInput && curveRef != null ? doc.Layers[curveRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;

      projDir = bUsePullFit ? Vector3d.Zero : camDir;

      Curve[] curves;
      // FitCurve passes only non-empty results to the conduit, so setting the returned array here
      // as well clears an old preview when a fit comes back empty.
      curveConduit.SetCurves(curves = FitCurve(doc, brep1Face, curve, projDir, isTransposed, 0, ts, bBezier, bMeetCurve, curveConduit, out prevMaxDev, out trimCurve, out splitCurve, ref maxDev));

      if (curves.Length == 0)
      {
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4111));
      }

      int workingDirection = isTransposed == true ? 1 : 0;

      curveConduit.SetTrimCurveColor(Rhino.ApplicationSettings.AppearanceSettings.SelectedObjectColor);

      doc.Views.Redraw();

      Dictionary<int, List<List<double>>> dToListList = new Dictionary<int, List<List<double>>>();
      List<List<double>> useThisList = new List<List<double>>();
      // The face's degree in the working direction is the starting degree and the Degree option's
      // minimum.
      nDegree = brepFace.Degree(workingDirection);
      dToListList.Add(nDegree, useThisList);

      List<Curve> crvs = new List<Curve>();

      int minimumDegree = nDegree;
      int blending_degree = minimumDegree;

      Rhino.Input.Custom.OptionInteger occDegreeOpt = new Rhino.Input.Custom.OptionInteger(minimumDegree, minimumDegree, 31);

      while (true)
      {

        GetOption go_opt = new GetOption();
        go_opt.AcceptNothing(true);

        string pressEnterMsg = Rhino.UI.Localization.LocalizeString("Press Enter when done", 2305);
        // Only the edge deviation is shown in this prompt, and only when it is above SqrtEpsilon.
        if (!double.IsNaN(maxDev) && maxDev > RhinoMath.SqrtEpsilon)
        {
          pressEnterMsg += string.Format(Rhino.UI.Localization.LocalizeString(" (max deviation = {0})", 2306), maxDev.ToString("G6", System.Globalization.CultureInfo.InvariantCulture));
        }
        go_opt.SetCommandPrompt(pressEnterMsg);

        int occBezierOptionIndex = go_opt.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("CreateBeziers", 2328), ref occBezierOpt);
        int occDivideInputOptIndex = go_opt.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("DeleteInput", 2125), ref occDivideInputOpt);
        int occProjectPullIndex = go_opt.AddOption(Rhino.UI.Localization.LocalizeString("Mode", 4112), bUsePullFit
          ? Rhino.UI.Localization.LocalizeString("Pull", 4107) : Rhino.UI.Localization.LocalizeString("Project", 4106), isHorizontal);
        int occDegreeOptIndex = -1;
        if (brepFace.UnderlyingSurface().HasNurbsForm() != 0)
        {
          occDegreeOptIndex = go_opt.AddOptionInteger(Rhino.UI.Localization.LocalizeCommandOptionName("Degree", 2008), ref occDegreeOpt);
        }
        int occMinimizeKnotsOptIndex = go_opt.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("EditKnots", 2329));
        rc = go_opt.Get();

        // Enter, Escape and every other result end the loop; rc decides Success or Cancel
        // afterwards.
        if (rc != Rhino.Input.GetResult.Option)
        {
          break;
        }

        int i = go_opt.Option().Index;

        if (i == occBezierOptionIndex)
        {
          bBezier = occBezierOpt.CurrentValue;
          curveConduit.SetCurves(curves = FitCurve(doc, brep1Face, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, curveConduit, out prevMaxDev, out trimCurve, out splitCurve, ref maxDev));
          if (curves.Length == 0)
          {
            RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 3253));
          }
          doc.Views.Redraw();
        }

        else if (i == occDivideInputOptIndex)
        {
          bDeleteInput = occDivideInputOpt.CurrentValue;
          curveConduit._curveColor = bDeleteInput && curveRef != null ? doc.Layers[curveRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;
          doc.Views.Redraw();
        }

        else if (i == occProjectPullIndex)
        {
          bUsePullFit = !bUsePullFit;
          isHorizontal = false;
          RhinoApp.WriteLine(bUsePullFit ? Rhino.UI.Localization.LocalizeString("Pull", 4107) : Rhino.UI.Localization.LocalizeString("Project", 4106));
          projDir = bUsePullFit ? Vector3d.Zero : camDir;
          curveConduit.SetCurves(curves = FitCurve(doc, brep1Face, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, curveConduit, out prevMaxDev, out trimCurve, out splitCurve, ref maxDev));
          if (curves.Length == 0)
          {
            RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4113));
          }

          doc.Views.Redraw();
        }

        else if (i == occDegreeOptIndex)
        {
          // Degree handling matches the other Pick methods: save the knots on the old degree's
          // stack, then restore the new degree's latest snapshot or start it with no knots.
          if (occDegreeOpt.CurrentValue >= nDegree)
          {
            blending_degree = occDegreeOpt.CurrentValue;
          }

          useThisList.Add(new List<double>(ts));

          if (dToListList.TryGetValue(blending_degree, out useThisList))
          {
            if (useThisList.Count > 0)
            {
              ts = useThisList[useThisList.Count - 1];
              useThisList.RemoveAt(useThisList.Count - 1);
              projDir = bUsePullFit ? Vector3d.Zero : camDir;

              curveConduit.SetCurves(curves = FitCurve(doc, brep1Face, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, curveConduit, out prevMaxDev, out trimCurve, out splitCurve, ref maxDev));
              if (curves.Length == 0)
              {
                RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4114));
              }
              doc.Views.Redraw();
            }
          }
          else
          {
            useThisList = new List<List<double>>();
            blending_degree = occDegreeOpt.CurrentValue;
            dToListList.Add(blending_degree, useThisList);
            ts.Clear();
            projDir = bUsePullFit ? Vector3d.Zero : camDir;

            curveConduit.SetCurves(curves = FitCurve(doc, brep1Face, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, curveConduit, out prevMaxDev, out trimCurve, out splitCurve, ref maxDev));
            if (curves.Length == 0)
            {
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4115));
            }
            doc.Views.Redraw();
          }
        }

        else if (i == occMinimizeKnotsOptIndex)
        {
          crvs.Clear();
          // Knot editing works on a NURBS copy of the duplicated face's surface, constrained below
          // so picks land on it.
          NurbsSurface ns = brep1Face.Faces[0].ToNurbsSurface();
          bool bMid = bMidpoints;
          // crvs[k] is the iso curve at ts[k]; it is cleared above and rebuilt here so the indices
          // line up again.
          GetKnotExtremaIsoCurves(1 - workingDirection, ns, crvs, ts);
          Color surfaceColorInput = bDeleteInput && curveRef != null ? doc.Layers[curveRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;

          GetInsertKnotSurfacePoint get_point_on_srf = new GetInsertKnotSurfacePoint(ns, crvs, ts, () => false, () => bMid, 1 - workingDirection, surfaceColorInput);
          SurfaceKnotDraw surfaceKnotDraw = new SurfaceKnotDraw(() => get_point_on_srf.ClosestCurve, crvs, 1 - workingDirection, surfaceColorInput, () => bMid, ns);

          for (; ; )
          {

            // Clear the prior options
            get_point_on_srf.ClearCommandOptions();
            get_point_on_srf.SetCursor(Rhino.UI.CursorStyle.Default);

            int occBezierOptionIndex1 = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("CreateBeziers", 2313), ref occBezierOpt);
            int occDivideInputOptIndex1 = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("DeleteInput", 2125), ref occDivideInputOpt);
            int occProjectPullIndex1 = get_point_on_srf.AddOption(Rhino.UI.Localization.LocalizeString("Mode", 4116), bUsePullFit
              ? Rhino.UI.Localization.LocalizeString("Pull", 4107) : Rhino.UI.Localization.LocalizeString("Project", 4106), isHorizontal);
            int occMidpointsOptIndex = get_point_on_srf.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("Midpoints", 2330), ref occMidpointsOpt);
            int occAutomaticOptIndex = get_point_on_srf.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Automatic", 2512));

            pressEnterMsg = Rhino.Runtime.HostUtils.RunningOnWindows
              ? Rhino.UI.Localization.LocalizeString("Point on surface to add knot. Hold Ctrl to remove knot. Press Enter when done", 2307)
              : Rhino.UI.Localization.LocalizeString("Point on surface to add knot. Hold CMD to remove knot. Press Enter when done", 2308);
            if (!double.IsNaN(maxDev) && maxDev > RhinoMath.SqrtEpsilon)
            {
              pressEnterMsg += string.Format(Rhino.UI.Localization.LocalizeString(" (max deviation = {0})", 2309), maxDev.ToString("G6", System.Globalization.CultureInfo.InvariantCulture));
            }

            get_point_on_srf.SetCommandPrompt(pressEnterMsg);

            get_point_on_srf.AcceptUndo(useThisList.Count > 0);
            get_point_on_srf.Constrain(ns, false);
            get_point_on_srf.AcceptNothing(true);

            surfaceKnotDraw.Enabled = false;
            curveConduit.Enabled = false;
            get_point_on_srf.UpdateConstructionPoints(ts); //update the points because m_closest_curve may have changed
            surfaceKnotDraw.SetPoints(get_point_on_srf.GetConstructionPoints());
            surfaceKnotDraw.Enabled = true;
            curveConduit.Enabled = true;
            doc.Views.Redraw();
            rc = get_point_on_srf.Get();
            // Read right after Get; a non-negative index on a point pick removes that knot.
            int closest_curve_index = get_point_on_srf.ClosestCurve;

            if (rc == Rhino.Input.GetResult.Option)
            {
              if (get_point_on_srf.Option().Index == occMidpointsOptIndex)
              {
                bMid = bMidpoints = occMidpointsOpt.CurrentValue;
                continue;
              }

              if (get_point_on_srf.Option().Index == occBezierOptionIndex1)
              {
                bBezier = occBezierOpt.CurrentValue;
                curveConduit.SetCurves(curves = FitCurve(doc, brep1Face, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, curveConduit, out prevMaxDev, out trimCurve, out splitCurve, ref maxDev));
                if (curves.Length == 0)
                {
                  RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 3254));
                }
                doc.Views.Redraw();
              }
              else if (get_point_on_srf.Option().Index == occDivideInputOptIndex1)
              {
                bDeleteInput = occDivideInputOpt.CurrentValue;
                curveConduit._curveColor = bDeleteInput && curveRef != null ? doc.Layers[curveRef.Object().Attributes.LayerIndex].Color : doc.Layers.CurrentLayer.Color;
                doc.Views.Redraw();
              }
              else if (get_point_on_srf.Option().Index == occProjectPullIndex1)
              {
                bUsePullFit = !bUsePullFit;
                isHorizontal = false;
                RhinoApp.WriteLine(bUsePullFit ? Rhino.UI.Localization.LocalizeString("Pull", 4107) : Rhino.UI.Localization.LocalizeString("Project", 4106));
                projDir = bUsePullFit ? Vector3d.Zero : camDir;
                curveConduit.SetCurves(curves = FitCurve(doc, brep1Face, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, curveConduit, out prevMaxDev, out trimCurve, out splitCurve, ref maxDev));
                if (curves.Length == 0)
                {
                  RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4117));
                }
                doc.Views.Redraw();
              }
              else if (get_point_on_srf.Option().Index == occAutomaticOptIndex)
              {
                // Automatic knots, as in the other methods: the midpoints of distinct neighbouring
                // values in the merged surface knots and ts are inserted in sorted order, with one
                // undo snapshot for the batch.
                List<double> all_double = (workingDirection == 1 ? ns.KnotsV : ns.KnotsU).ToList();
                all_double.AddRange(ts);
                all_double.Sort();

                List<double> new_iso = new List<double>(all_double.Count);

                for (int j = 1; j < all_double.Count; j++)
                {
                  if (Math.Abs(all_double[j - 1] - all_double[j]) > RhinoMath.SqrtEpsilon)
                    new_iso.Add((all_double[j - 1] + all_double[j]) / 2.0);
                }

                if (new_iso.Count > 0)
                {
                  useThisList.Add(new List<double>(ts));
                  for (int j = 0; j < new_iso.Count; j++)
                  {
                    if (ts.Count == 0)
                    {
                      ts.Add(new_iso[j]);
                      crvs.Add(ns.IsoCurve(1 - workingDirection, new_iso[j]));
                    }
                    else if (new_iso[j] < ts[0] && Math.Abs(new_iso[j] - ts[0]) > RhinoMath.SqrtEpsilon)
                    {
                      ts.Insert(0, new_iso[j]);
                      Curve sideCrv = ns.IsoCurve(1 - workingDirection, new_iso[j]);
                      crvs.Insert(0, sideCrv);
                    }
                    else if (new_iso[j] > ts[ts.Count - 1] && Math.Abs(new_iso[j] - ts[ts.Count - 1]) > RhinoMath.SqrtEpsilon)
                    {
                      ts.Insert(ts.Count, new_iso[j]);
                      Curve sideCrv = ns.IsoCurve(1 - workingDirection, new_iso[j]);
                      crvs.Insert(crvs.Count, sideCrv);
                    }
                    else
                    {
                      for (int k = 0; k < ts.Count - 1; k++)
                      {
                        if (Math.Abs(new_iso[j] - ts[k]) < RhinoMath.SqrtEpsilon)
                        {
                          break;
                        }
                        else if (new_iso[j] > ts[k] && new_iso[j] < ts[k + 1] && Math.Abs(new_iso[j] - ts[k]) > RhinoMath.SqrtEpsilon && Math.Abs(new_iso[j] - ts[k + 1]) > RhinoMath.SqrtEpsilon)
                        {
                          ts.Insert(k + 1, new_iso[j]);
                          Curve sideCrv = ns.IsoCurve(1 - workingDirection, new_iso[j]);
                          crvs.Insert(k + 1, sideCrv);
                          break;
                        }
                      }
                    }

                  }

                  projDir = bUsePullFit ? Vector3d.Zero : camDir;

                  curveConduit.SetCurves(curves = FitCurve(doc, brep1Face, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, curveConduit, out prevMaxDev, out trimCurve, out splitCurve, ref maxDev));
                  if (curves.Length == 0)
                  {
                    RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4118));
                  }

                  doc.Views.Redraw();
                }
              }
            }

            else if (rc == Rhino.Input.GetResult.Point && closest_curve_index >= 0)
            {
              // The snapshot comes first so Undo can restore the removed knot; ts and crvs lose
              // the same index.
              useThisList.Add(new List<double>(ts));
              ts.RemoveAt(closest_curve_index);
              crvs.RemoveAt(closest_curve_index);

              projDir = bUsePullFit ? Vector3d.Zero : camDir;

              curveConduit.SetCurves(curves = FitCurve(doc, brep1Face, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, curveConduit, out prevMaxDev, out trimCurve, out splitCurve, ref maxDev));
              if (curves.Length == 0)
              {
                RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4119));
              }

              doc.Views.Redraw();
            }

            else if (rc == Rhino.Input.GetResult.Point)
            {
              double s = 0.0, t = 0.0;
              if (get_point_on_srf.PointOnSurface(out s, out t) != null || ns.ClosestPoint(get_point_on_srf.Point(), out s, out t))
              {
                bool bRepeat = false, bKnotAdded = false;
                NurbsSurfaceKnotList Shared_knots = (workingDirection == 1 ? ns.KnotsV : ns.KnotsU);
                // The picked parameter in the working direction; a value matching a surface knot
                // within SqrtEpsilon is ignored.
                double knotT = (workingDirection == 1 ? t : s);

                for (int j = 0; j < Shared_knots.Count; j++)
                {
                  if (Math.Abs(knotT - Shared_knots[j]) < RhinoMath.SqrtEpsilon)
                  {
                    bRepeat = true;
                    break;
                  }
                }

                if (bRepeat)
                {
                  continue;
                }
                else
                {
                  if (ts.Count == 0)
                  {
                    useThisList.Add(new List<double>(ts));
                    ts.Add(knotT);
                    crvs.Add(ns.IsoCurve(1 - workingDirection, knotT));
                    bKnotAdded = true;
                  }
                  else
                  {
                    if (knotT < ts[0] && Math.Abs(knotT - ts[0]) > RhinoMath.SqrtEpsilon)
                    {
                      useThisList.Add(new List<double>(ts));
                      ts.Insert(0, knotT);
                      Curve sendCrv = ns.IsoCurve((1 - workingDirection), knotT);
                      crvs.Insert(0, sendCrv);
                      bKnotAdded = true;
                    }
                    else if (knotT > ts[ts.Count - 1] && Math.Abs(knotT - ts[ts.Count - 1]) > RhinoMath.SqrtEpsilon)
                    {
                      useThisList.Add(new List<double>(ts));
                      ts.Insert(ts.Count, knotT);
                      Curve sendCrv = ns.IsoCurve((1 - workingDirection), knotT);
                      crvs.Insert(crvs.Count, sendCrv);
                      bKnotAdded = true;
                    }
                    else
                    {
                      for (int j = 0; j < ts.Count - 1; j++)
                      {
                        if (Math.Abs(knotT - ts[j]) < RhinoMath.SqrtEpsilon)
                        {
                          bRepeat = true;
                          break;
                        }
                        else if (knotT > ts[j] && knotT < ts[j + 1] && Math.Abs(knotT - ts[j]) > RhinoMath.SqrtEpsilon && Math.Abs(knotT - ts[j + 1]) > RhinoMath.SqrtEpsilon)
                        {
                          useThisList.Add(new List<double>(ts));
                          ts.Insert(j + 1, knotT);
                          Curve sendCrv = ns.IsoCurve((1 - workingDirection), knotT);
                          crvs.Insert(j + 1, sendCrv);
                          bKnotAdded = true;
                          break;
                        }
                      }
                    }
                    if (bRepeat)
                    {
                      continue;
                    }
                  }

                  if (!bKnotAdded)
                  {
                    continue;
                  }

                  projDir = bUsePullFit ? Vector3d.Zero : camDir;

                  curveConduit.SetCurves(curves = FitCurve(doc, brep1Face, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, curveConduit, out prevMaxDev, out trimCurve, out splitCurve, ref maxDev));
                  if (curves.Length == 0)
                  {
                    RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4120));
                  }

                  doc.Views.Redraw();
                }
              }
              else
              {
                break;
              }
            }

            else if (rc == Rhino.Input.GetResult.Undo)
            {
              if (useThisList.Count > 0)
              {
                // The previous snapshot replaces ts as a whole, so crvs is rebuilt from it with
                // the draw conduit off.
                ts = useThisList[useThisList.Count - 1];
                useThisList.RemoveAt(useThisList.Count - 1);
                surfaceKnotDraw.Enabled = false;
                crvs.Clear();

                GetKnotExtremaIsoCurves(1 - workingDirection, ns, crvs, ts);
                surfaceKnotDraw.Enabled = true;
                projDir = bUsePullFit ? Vector3d.Zero : camDir;

                curveConduit.SetCurves(curves = FitCurve(doc, brep1Face, curve, projDir, isTransposed, blending_degree, ts, bBezier, bMeetCurve, curveConduit, out prevMaxDev, out trimCurve, out splitCurve, ref maxDev));
                if (curves.Length == 0)
                {
                  RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Cannot fit the curve with current settings.", 4121));
                }

                doc.Views.Redraw();
              }
            }

            else
            {
              // Enter, Escape or any other result ends knot editing and returns to the option
              // prompt.
              break;
            }
          }
          surfaceKnotDraw.Enabled = false;
        }

        else
        {
          break;
        }
      }
      // The conduit is switched off before returning, so no preview is left on screen for the
      // caller.
      curveConduit.Enabled = false;
      // Raw parameters in the surface's domain; FitCurve normalizes them again when the caller
      // fits.
      knotExtrema = ts.ToArray();
      bBezier = occBezierOpt.CurrentValue;
      if (Rhino.Input.GetResult.Cancel == rc)
      {
        return Rhino.Commands.Result.Cancel;
      }

      nDegree = blending_degree;
      return Rhino.Commands.Result.Success;
    }
    #endregion

    #region test command picks

    /// <summary>
    /// Picks a trimmed surface edge for the test refit, with the number of knots to insert in each
    /// span and the extension (a further knot, 0 to 1) as options.
    /// </summary>
    internal static Result PickFitTrimEdgeStuff(out BrepEdge brepEdge, ref int insertKnots, ref double extendLength)
    {
      brepEdge = null;
      // Knots to insert per span may range from 0 to 100.
      var knotsOpt = new Rhino.Input.Custom.OptionInteger(insertKnots, 0, 100);
      var extendOpt = new Rhino.Input.Custom.OptionDouble(extendLength);
      while (true)
      {
        var get_edge = new GetObject();
        get_edge.SubObjectSelect = true;
        get_edge.SetCommandPrompt("Select a trimmed surface edge");
        get_edge.GeometryFilter = ObjectType.EdgeFilter;
        get_edge.GeometryAttributeFilter = Rhino.Input.Custom.GeometryAttributeFilter.TrimmingBoundaryEdge;
        get_edge.AddOptionInteger("InsertKnots", ref knotsOpt);
        get_edge.AddOptionDouble("ExtendLength", ref extendOpt);
        var rc = get_edge.Get();
        // Option values are copied back after every Get, including the one that cancels, so the
        // ref parameters always hold the last value shown.
        insertKnots = knotsOpt.CurrentValue;
        extendLength = extendOpt.CurrentValue;
        if (rc == GetResult.Option)
          continue;
        if (rc != GetResult.Object || get_edge.ObjectCount != 1)
          return Result.Cancel;
        brepEdge = get_edge.Object(0).Edge();
        // Success only when the pick is an edge; a pick that gives no edge returns Failure, not
        // Cancel.
        return brepEdge != null ? Result.Success : Result.Failure;
      }
    }

    /// <summary>
    /// Picks a curve and a surface for the test curve fit, with the knots to insert in each span, the
    /// extension and whether to extend as options; the projection follows the active construction
    /// plane's normal.
    /// </summary>
    internal static Result PickFitCurveStuff(RhinoDoc doc, out Brep brep, out Curve curve, out Vector3d direction,
      ref int insertKnots, ref double extendLength, ref bool bExtend, ref bool unused1, ref bool unused2)
    {
      brep = null;
      curve = null;
      // The projection direction is fixed from the active view's construction plane before any
      // pick.
      direction = doc.Views.ActiveView.ActiveViewport.ConstructionPlane().Normal;
      var knotsOpt = new Rhino.Input.Custom.OptionInteger(insertKnots, 0, 100);
      var extendOpt = new Rhino.Input.Custom.OptionDouble(extendLength);
      var bExtendOpt = new Rhino.Input.Custom.OptionToggle(bExtend, "No", "Yes");
      // Two stages with the same options: first a curve, then a surface. An option click repeats
      // the current stage, and any other non-object result cancels.
      foreach (var filter in new[] { ObjectType.Curve, ObjectType.Surface })
      {
        while (true)
        {
          var go = new GetObject();
          go.SubObjectSelect = true;
          go.SetCommandPrompt(filter == ObjectType.Curve ? "Select a curve" : "Select a surface");
          go.GeometryFilter = filter;
          go.AddOptionInteger("InsertKnots", ref knotsOpt);
          go.AddOptionDouble("ExtendLength", ref extendOpt);
          go.AddOptionToggle("Extend", ref bExtendOpt);
          var rc = go.Get();
          insertKnots = knotsOpt.CurrentValue;
          extendLength = extendOpt.CurrentValue;
          bExtend = bExtendOpt.CurrentValue;
          if (rc == GetResult.Option)
            continue;
          if (rc != GetResult.Object || go.ObjectCount != 1)
            return Result.Cancel;
          if (filter == ObjectType.Curve)
            curve = go.Object(0).Curve();
          else
            brep = go.Object(0).Face()?.DuplicateFace(false);
          break;
        }
      }
      return curve != null && brep != null ? Result.Success : Result.Failure;
    }

    /// <summary>True when the edge runs across its face's surface in U, false in V (or not at all).</summary>
    internal static bool getEdgeUorVFlow(BrepEdge brepEdge, BrepFace brepFace)
    {
      // Uses the active document's tolerance rather than a parameter, so the result depends on
      // which document is active.
      int flowDirection = UnsafeNativeMethods.RHC_RhinoRefitTrimFlowDirection(Interop.NativeGeometryConstPointer(brepFace), Interop.NativeGeometryConstPointer(brepEdge), RhinoDoc.ActiveDoc.ModelAbsoluteTolerance);
      // Direction 0 means the edge runs across in U; direction 1 and every negative failure value
      // give false.
      return 0 == flowDirection;
    }

    /// <summary>True when the curve, projected along the direction, runs across the surface in U; false in V (or not at all).</summary>
    internal static bool getCurveUorVFlow(Curve curve, Surface surface, double tol, Vector3d direction)
    {
      // The check's flags are local and discarded; only a passing check with no transposition
      // gives true.
      bool isTransposed = false, bForceProceed = false;
      return UnsafeNativeMethods.RHC_RhIsRefitTrimValid(Interop.NativeGeometryConstPointer(surface), Interop.NativeGeometryConstPointer(curve), direction, tol, false,
        Point3d.Origin, IntPtr.Zero, IntPtr.Zero, ref isTransposed, ref bForceProceed) && !isTransposed;
    }

    #endregion

  }
}
