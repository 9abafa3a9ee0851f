/*
 * Provides the shared machinery for fillet commands that blend between one or two picked surfaces:
 * picking faces or curves, handling command-line and dialog options, previewing, committing
 * results to the document, and replaying history. A derived command supplies CreateFillets, which
 * fills two lists of trimmed input breps and one list of fillet breps. Every path here
 * (interactive preview, non-interactive run, history replay) calls it and then decides what to add
 * or delete. Option values live in shared fields that the command line, the view-model events,
 * persisted settings and history records all read and write. In interactive runs
 * ComputePreviewBreps refreshes the lists behind PreviewBreps0, PreviewBreps1 and PreviewFillets,
 * and RunCommandPreview commits those same lists when the user ends the prompt.
 */
using Rhino;
using Rhino.Geometry;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Commands.Commands.SurfaceFillets
{
    /// <summary>
    /// Values are stored as plain ints in _nBlendType, settings and history, and loaders reset
    /// anything outside 0..3 to Normal. Only the first three values have an entry in the localized
    /// list built in the constructor.
    /// </summary>
    public enum FilletBlendType
    {
        Normal = 0,
        TangentExtreme = 1,
        Operation = 2,
        GT2 = 3
    };

    public abstract class SurfaceFilletCommandBase : Command
    {
        #region members

        /// <summary>
        /// Raw toggle; read it through ContinueOn, which also forces false when AllowContinue is
        /// false. Replayed history records that predate this item set it to false.
        /// </summary>
        protected bool _bContinueAcrossFaces;

        /// <summary>
        /// When set together with Trim, trimmed pieces and fillets are joined before being added to
        /// the document; without Trim it has no effect on what is added.
        /// </summary>
        protected bool _bJoin;

        /// <summary>
        /// Set by the view model's recycle event just before a cancel is posted. ProcessOptions
        /// consumes it, so that one cancel restarts the prompt instead of ending the command.
        /// </summary>
        bool _bRecyclingCommandLine;

        /// <summary>
        /// Holds a FilletBlendType as an int and doubles as the selected index in sBlendType. This
        /// is why the list option is only offered while the value is below GT2.
        /// </summary>
        protected internal int _nBlendType = (int)FilletBlendType.Normal;

        /// <summary>
        /// Slider values kept in -1..1: GetSettings clamps them, and the command-line options are
        /// created with those bounds.
        /// </summary>
        protected double _dTanSlider;
        protected double _dInnerSlider;

        protected RhinoDoc _doc = null;

        protected bool _bZebraMode;

        protected bool _bAutoPreview = true;

        /// <summary>
        /// Localized names for the blend-type list option. Their order makes a list index equal to
        /// the FilletBlendType value for Normal, TangentExtreme and Operation.
        /// </summary>
        protected readonly string[] sBlendType;
        /// <summary>
        /// _isInPreviewMode is true, when user interacts with the preview conduit
        /// </summary>
        protected bool IsInPreviewMode { get; private set; }
        #endregion

        #region members hold preview breps, fillets

        /// <summary>
        /// Output lists filled by CreateFillets during ComputePreviewBreps; RunCommandPreview
        /// commits them after the interactive loop. Index 0 belongs to the first input, index 1 to
        /// the second.
        /// </summary>
        protected List<Brep> _resultBreps0 = null;
        protected List<Brep> _resultBreps1 = null;
        /// <summary>
        /// Lists shown during preview. They hold the same Brep instances as the result lists, plus
        /// the untrimmed input breps when a side has no pieces. Clearing them disposes those Breps.
        /// </summary>
        protected List<Brep> _previewBreps0 = null;
        protected List<Brep> _previewBreps1 = null;
        protected List<Brep> _previewFillets = null;

        #endregion members hold resutl preview breps, fillets

        #region members hold and output info about surface/shape inputs
        /// <summary>
        /// Input objects and attributes used by the trim steps. The attributes are copied onto
        /// replacement breps and the referenced objects are deleted. A null second reference means
        /// single-surface input; equal object ids mean one object was picked twice.
        /// </summary>
        protected ObjRef _surfObjref0 = null;
        protected ObjRef _surfObjref1 = null;
        protected ObjectAttributes _surfAttributes0 = null;
        protected ObjectAttributes _surfAttributes1 = null;

        /// <summary>
        /// Face references and faces the fillet is built between; the second pair stays null for
        /// single-face input. These are what SetHistoryInfo records and GetHistoryInfo restores.
        /// </summary>
        protected ObjRef _face0Ref;
        protected ObjRef _face1Ref;
        protected BrepFace _face0;
        protected BrepFace _face1;
        /// <summary>
        /// Pick locations in each face's (u, v) parameter space, moved off exact domain bounds by
        /// GetSurfaceInfo. They stay Unset until a face is picked or history is replayed.
        /// </summary>
        protected Point2d _face0SelPt = Point2d.Unset;
        protected Point2d _face1SelPt = Point2d.Unset;
        internal int BlendType { get { return _nBlendType; } }
        internal ObjRef Face0Ref { get { return _face0Ref; } }
        internal ObjRef Face1Ref { get { return _face1Ref; } }
        internal BrepFace Face0 { get { return _face0; } }
        internal BrepFace Face1 { get { return _face1; } }
        internal List<Brep> PreviewBreps0 { get { return _previewBreps0; } }
        internal List<Brep> PreviewBreps1 { get { return _previewBreps1; } }
        internal List<Brep> PreviewFillets { get { return _previewFillets; } }

        #endregion members hold and output info about surface inputs

        /// <summary>
        /// Command-line option objects, built by CreateOptions from the current field values and
        /// read back in ProcessOptions.
        /// </summary>
        protected Rhino.Input.Custom.OptionDouble _tanSliderOption = null;
        protected Rhino.Input.Custom.OptionDouble _innerSliderOption = null;
        protected Rhino.Input.Custom.OptionToggle _extendOption = null;
        protected Rhino.Input.Custom.OptionToggle _continueOption = null;
        protected Rhino.Input.Custom.OptionToggle _trimOption = null;
        protected Rhino.Input.Custom.OptionToggle _joinOption = null;
        protected Rhino.Input.Custom.OptionInteger _blendDegreeOption = null;

        /// <summary>
        /// Indices returned when options are added to the current prompt; -1 means not on the
        /// prompt. ProcessOptions matches the chosen option's index against these, so they must be
        /// refreshed whenever options are re-added.
        /// </summary>
        protected int _extendOptIndex = -1;
        protected int _continueOptIndex = -1;
        protected int _joinOptIndex = -1;
        protected int _trimOptIndex = -1;
        protected int _blendOptIndex = -1;
        protected int _tansliderOptIndex = -1;
        protected int _innersliderOptIndex = -1;
        protected int _blendDegreeOptIndex = -1;

        protected SurfaceFilletCommandBase()
        {
            sBlendType = new string[]
            {
                Localization.LocalizeString("Arc", 2279),
                Localization.LocalizeString("Deformable", 2280),
                Localization.LocalizeString("G2Blend", 2281)
            };
        }

        /// <summary>
        /// Builds fillets from the current face fields and option values. Implementations append
        /// trimmed pieces of the first and second input to resBreps0 and resBreps1 and the fillet
        /// surfaces to Fillets. Callers here judge success mainly by whether Fillets ends up empty.
        /// </summary>
        protected abstract bool CreateFillets(List<Brep> resBreps0, List<Brep> resBreps1, List<Brep> Fillets);

        /// <summary>
        /// Track whether we should finish extending the base surface(s) through their edges
        ///  </summary>
        private bool _bExtend = true;
        internal bool TrimOn
        {
            get
            {
                return _bTrim;
            }
        }

        /// <summary>
        /// Masks the stored toggle with AllowExtend, so a command that disallows extension reports
        /// false to settings, history and the view model even if _bExtend is true.
        /// </summary>
        internal bool ExtendOn
        {
            get
            {
                if (!AllowExtend) return false;
                return _bExtend;
            }
        }

        internal bool ContinueOn
        {
            get
            {
                if (!AllowContinue) return false;
                return _bContinueAcrossFaces;
            }
        }

        internal bool JoinOn
        {
            get
            {
                return _bJoin;
            }
        }

        /// <summary>
        /// Derived commands override these to withhold the Extend or ContinueAcrossFaces behaviour.
        /// When one is false its option is not added by AddOptions and the matching getter reads
        /// false.
        /// </summary>
        protected virtual bool AllowExtend => true;
        protected virtual bool AllowContinue => true;

        #region History Functions

        /// <summary>
        /// Defaults used before settings or history load. GetSettings keeps blend degree in 3..5
        /// and rail degree at 3 or 5.
        /// </summary>
        protected int _nBlendDegree = 3;
        protected int _nRailDegree = 3;
        protected bool _bTrim = true;

        /// <summary>
        /// Written into every new history record. GetHistoryInfo compares a stored version against
        /// fixed thresholds to decide which items the record contains.
        /// </summary>
        protected int HistoryVersion => 20260603;

        /// <summary>
        /// Restores faces and option fields from a history record and returns false as soon as any
        /// required item is missing, which makes replay abort. Both faces fall back to the first
        /// face of their brep when the reference has no face component. The second face is
        /// optional, matching single-surface fillets. Extend is read only when AllowExtend is true,
        /// and ContinueAcrossFaces only exists in newer records.
        /// </summary>
        protected virtual bool GetHistoryInfo(ReplayHistoryData historyData, out Guid[] creation_order_ids)
        {
            creation_order_ids = new Guid[0];
            // Records older than the first supported version hold none of the items read below.
            if (historyData.HistoryVersion < 20230227)
                return false; // history not supported

            _face0Ref = historyData.GetRhinoObjRef((int)FilletHistoryData.Item.Face0);
            if (_face0Ref == null)
                return false;
            // When the reference resolves to no face, the owning brep's first face is used
            // instead.
            _face0 = _face0Ref.Face();
            if (_face0 == null)
            {
                var brep = _face0Ref.Brep();
                if (brep == null)
                    return false;
                _face0 = brep.Faces[0];
            }
            if (_face0 == null)
                return false;

            _face1Ref = historyData.GetRhinoObjRef((int)FilletHistoryData.Item.Face1);
            if (_face1Ref != null)
            {
                _face1 = _face1Ref.Face();
                if (_face1 == null)
                {
                    var brep = _face1Ref.Brep();
                    if (brep == null)
                        return false;
                    _face1 = brep.Faces[0];
                }
                if (_face1 == null)
                    return false;
            }

            if (!historyData.TryGetBool((int)FilletHistoryData.Item.Trim, out _bTrim))
                return false;

            if (AllowExtend && !historyData.TryGetBool((int)FilletHistoryData.Item.Extend, out _bExtend))
                return false;

            if (!historyData.TryGetInt((int)FilletHistoryData.Item.BlendType, out _nBlendType))
                return false;

            if (!historyData.TryGetInt((int)FilletHistoryData.Item.BlendDegree, out _nBlendDegree))
                return false;

            if (!historyData.TryGetInt((int)FilletHistoryData.Item.RailDegree, out _nRailDegree))
                return false;

            if (!historyData.TryGetDouble((int)FilletHistoryData.Item.InnerSlider, out _dInnerSlider))
                return false;

            if (!historyData.TryGetDouble((int)FilletHistoryData.Item.TanSlider, out _dTanSlider))
                return false;

            if (!historyData.TryGetGuids((int)FilletHistoryData.Item.CreationOrderIds, out creation_order_ids))
                return false;

            // Older records lack the ContinueAcrossFaces item; they are treated as not continuing
            // instead of failing.
            if (historyData.HistoryVersion >= 20250526)
            {
                if (!historyData.TryGetBool((int)FilletHistoryData.Item.ContinueAcrossFaces, out _bContinueAcrossFaces))
                    return false;
            }
            else
            {
                _bContinueAcrossFaces = false;
            }

            return true;
        }

        /// <summary>
        /// Printed whenever no fillet results; derived commands can override it to give a more
        /// specific reason.
        /// </summary>
        public virtual string GetFilletFailureMessage()
        {
            return Localization.LocalizeString("Fillet creation failed.", 2483);
        }

        /// <summary>
        /// Rebuilds the fillets when an input of a recorded fillet changes. It clears all state,
        /// reloads inputs and options from the record, recomputes selection points from the stored
        /// references and runs CreateFillets. It then replaces trimmed inputs if Trim was on and
        /// maps the new fillets onto the record's result slots in creation order.
        /// </summary>
        protected override bool ReplayHistory(ReplayHistoryData historyData)
        {
            // Clears faces, previews and option indices from any earlier run so nothing stale
            // feeds CreateFillets.
            ResetAll();

            if (!GetHistoryInfo(historyData, out Guid[] ids))
                return false;

            // Recreate selection point from saved 2d parameter space point
#pragma warning disable 168
            double u, v;
#pragma warning restore 168
            // The stored reference carries the original pick location. SurfaceParameter returns
            // null when it has no surface, which aborts replay.
            if (_face0Ref.SurfaceParameter(out u, out v) is null) return false;
            _face0SelPt.X = u;
            _face0SelPt.Y = v;
            if (_face1Ref != null)
            {
                if (_face1Ref.SurfaceParameter(out u, out v) is null) return false;
                _face1SelPt.X = u;
                _face1SelPt.Y = v;
            }

            var doc = historyData.Document;
            var resBreps = new List<Brep>[2];
            var previewFillets = new List<Brep>();
            resBreps[0] = new List<Brep>();
            resBreps[1] = new List<Brep>();

            var res = CreateFillets(resBreps[0], resBreps[1], previewFillets);

            // No fillet means failure even when CreateFillets returned true; its return value is
            // not consulted here.
            if (previewFillets.Count <= 0)
            {
                RhinoApp.WriteLine(GetFilletFailureMessage());
                return false;
            }

            // Trimmed pieces replace the inputs only when the record was made with Trim on.
            if (_bTrim)
            {
                var refs = new ObjRef[] { _surfObjref0, _surfObjref1 };
                var objAttrs = new ObjectAttributes[] { _surfAttributes0, _surfAttributes1 };
                var brepsModified = new bool[2];
                if (refs[1] == null)
                {
                    // Single surface input that may have been split
                    brepsModified[0] = resBreps[0].Count > 0;
                }
                else if (refs[0].ObjectId != refs[1].ObjectId)
                {
                    // Did the input surfaces get replaced with new breps?
                    brepsModified[0] = resBreps[0].Count > 0;
                    brepsModified[1] = resBreps[1].Count > 0;
                }
                else
                {
                    // The same surface was selected twice and a single corner fillet created
                    // between its sub-surfaces.
                    // This gets reported later as result brep in resBreps[0].
                    brepsModified[0] = resBreps[0].Count > 0;
                    brepsModified[1] = false;
                }

                for (int i = 0; i < 2; i++)
                {
                    // Each replacement piece is added with the input's attributes and inherits its
                    // grips state and active visual analysis modes, so the replacement keeps the
                    // input's display state.
                    if (resBreps[i].Count > 0)
                    {
                        var att = objAttrs[i];
                        var analysisModes = refs[i].Object().GetActiveVisualAnalysisModes();

                        var gripsOn = refs[i].Object().GripsOn;
                        for (int j = 0; j < resBreps[i].Count; j++)
                        {
                            var id = doc.Objects.Add(resBreps[i][j], att);
                            var obj = doc.Objects.FindId(id);
                            if (obj != null)
                            {
                                if (gripsOn)
                                {
                                    obj.GripsOn = gripsOn;
                                }
                                if (analysisModes != null)
                                {
                                    for (int m = 0; m < analysisModes.Length; m++)
                                    {
                                        obj.EnableVisualAnalysisMode(analysisModes[m], true);
                                    }
                                }
                            }
                        }
                        // brepsModified decides deletion. For a surface picked twice slot 1 is
                        // false, so the shared object is deleted once, through slot 0.
                        if (brepsModified[i])
                        {
                            doc.Objects.Delete(refs[i], true);
                            UnsafeNativeMethods.RhinoHistoryManager_DeleteObjectHelper(
                              doc.RuntimeSerialNumber,
                              refs[i].Object().ConstPointer());
                        }
                    }
                }
            }

            var results = historyData.Results;
            // Joining preserves existing ids from rehosting old results
            for (int i = results.Length - 1; i >=0; i--)
            {
                // Walks from the end, moving each existing result to the slot matching its id's
                // position in the recorded creation order. After a swap i is incremented so the
                // loop's decrement revisits the same slot with the result that just arrived.
                // Example: ids [A, B], results [B, A]. At i = 1, A has index 0, so a swap gives
                // [A, B]. The loop returns to i = 1, where B already sits at its own index and
                // stays.
                var existingResult = results[i];
                if (existingResult.ExistingObject != null)
                {
                    var index = Array.IndexOf(ids, existingResult.ExistingObject.Attributes.ObjectId);
                    if (index >= 0 && index < i)
                    {
                        var resultHolder = results[i];
                        results[i] = results[index];
                        results[index] = resultHolder;
                        i += 1;
                    }

                    // The reordered array is pushed back after each existing-object check, so the
                    // record always holds the current order.
                    historyData.UpdateResultArray(results);
                }
            }

            // Matches the slot count to the new fillet count. Extra fillets get freshly appended
            // result slots, and surplus old slots are emptied with a null brep. Example: 3 old
            // results and 2 fillets leave slot 2 updated to null.
            int final_count = previewFillets.Count;
            if (final_count > results.Length)
            {
                int old_count = results.Length;
                Array.Resize(ref results, final_count);
                for (int i = old_count; i < final_count; i++)
                {
                    results[i] = historyData.AppendHistoryResult();
                }
            }
            else if (final_count < results.Length)
            {
                for (int i = final_count; i < results.Length; i++)
                {
                    results[i].UpdateToBrep(null, null);
                }
            }

            // Fillets take document default attributes, not the inputs' attributes.
            var att_default = historyData.Document.CreateDefaultAttributes();
            for (int i = 0; i < previewFillets.Count; i++)
            {
                results[i].UpdateToBrep(previewFillets[i], att_default);
                // Null out fillet after ReplayHistoryResult call so fillet can be cleaned up if replay fails
                previewFillets[i] = null;
            }

            return true;
        }

        /// <summary>
        /// Writes every item GetHistoryInfo reads, tagged with HistoryVersion. creation_order_ids
        /// lists the new objects in the order they were added; replay uses it to put results back
        /// in that order.
        /// </summary>
        protected virtual void SetHistoryInfo(HistoryRecord history, List<Guid> creation_order_ids)
        {
            history.SetHistoryVersion(HistoryVersion);
            if (Face0Ref != null)
                history.SetObjRef((int)FilletHistoryData.Item.Face0, Face0Ref);
            if (Face1Ref != null)
                history.SetObjRef((int)FilletHistoryData.Item.Face1, Face1Ref);
            history.SetBool((int)FilletHistoryData.Item.Trim, TrimOn);
            history.SetBool((int)FilletHistoryData.Item.Extend, ExtendOn);
            history.SetInt((int)FilletHistoryData.Item.BlendType, BlendType);
            history.SetInt((int)FilletHistoryData.Item.BlendDegree, _nBlendDegree);
            history.SetInt((int)FilletHistoryData.Item.RailDegree, _nRailDegree);
            history.SetDouble((int)FilletHistoryData.Item.InnerSlider, _dInnerSlider);
            history.SetDouble((int)FilletHistoryData.Item.TanSlider, _dTanSlider);
            history.SetGuids((int)FilletHistoryData.Item.CreationOrderIds, creation_order_ids);
            history.SetBool((int)FilletHistoryData.Item.ContinueAcrossFaces, _bContinueAcrossFaces);
        }

        #endregion


        // Helpers for GetSurface and GetCurve

        protected Result GetSurfaceInfo(GetObject go, out ObjRef fobref, out BrepFace face, out Point2d faceSelPt, out ObjRef objRef, out ObjectAttributes objAtt)
        {
            // Extracts the picked face, its owning object and attributes, and a pick point in (u,
            // v) from the first object of a finished GetObject. A pick that does not resolve to a
            // face fails.
            face = null;
            faceSelPt = Point2d.Unset;
            objRef = null;
            objAtt = null;

            // Record Surface or Polysurface info
            fobref = go.Object(0);
            if (fobref == null)
            {
                return Result.Failure;
            }

            objAtt = fobref.Object().Attributes;
            face = fobref.Face();
            if (face == null)
                return Result.Failure;

            // Record face selection point in surface parameter space
            Point3d fselpt = fobref.SelectionPoint();
            // Without a usable 3D pick point, or if projecting onto the face fails, the lower
            // corner of the face domain is used.
            double u = 0, v = 0;
            if (fselpt == Point3d.Unset || !face.ClosestPoint(fselpt, out u, out v))
            {
                u = face.Domain(0).Min;
                v = face.Domain(1).Min;
            }
            if (!RhinoMath.IsValidDouble(u) || !RhinoMath.IsValidDouble(v))
            {
                return Result.Failure;
            }
            // A parameter lying exactly on a domain bound is pulled 1% toward the middle. Example:
            // domain [0, 10] and u = 0 gives 0.99*0 + 0.01*5 = 0.05; u = 10 gives 9.9 + 0.05 =
            // 9.95.
            if (u == face.Domain(0).Min || u == face.Domain(0).Max)
            {
                u = 0.99 * u + 0.01 * face.Domain(0).Mid;
            }

            if (v == face.Domain(1).Min || v == face.Domain(1).Max)
            {
                v = 0.99 * v + 0.01 * face.Domain(1).Mid;
            }
            faceSelPt = new Point2d(u, v);

            // objRef is rebuilt from the whole object, so it names the object rather than the
            // picked face component; fobref keeps the face.
            RhinoObject obj = fobref.Object();
            if (obj != null)
                objRef = new ObjRef(obj);
            else
                objRef = fobref;

            return Result.Success;
        }

        /// <summary>
        /// Collects the picked curves and a selection parameter. Only the first curve's pick
        /// parameter is taken. With several curves they must join into exactly one curve within
        /// tol, and the pick is re-projected so curveSelPt refers to the joined curve. With no
        /// picked objects, curve stays null but the result is still Success.
        /// </summary>
        protected Result GetCurveInfo(GetObject go, double tol, out Curve curve, out double curveSelPt, out ObjRef[] objRefs)
        {
            curve = null;
            curveSelPt = double.NaN;

            objRefs = new ObjRef[go.ObjectCount];
            Curve[] crvs = new Curve[go.ObjectCount];
            for (int i = 0; i < go.ObjectCount; i++)
            {
                ObjRef obj = go.Object(i);
                if (obj != null)
                {
                    objRefs[i] = obj;
                    Curve c;
                    if (i == 0)
                        c = obj.CurveParameter(out curveSelPt);
                    else
                        c = obj.Curve();
                    crvs[i] = c;
                }
            }
            if (go.ObjectCount > 1)
            {
                // The 3D pick point is taken before joining, because the parameter only has
                // meaning on the first curve.
                Point3d selPt = crvs[0].PointAt(curveSelPt);
                Curve[] joined = Curve.JoinCurves(crvs, tol);
                if (joined.Length != 1)
                    return Result.Failure;
                curve = joined[0];
                if (!curve.ClosestPoint(selPt, out curveSelPt))
                    return Result.Failure;
            }
            else if (go.ObjectCount > 0)
            {
                curve = crvs[0];
            }
            return Result.Success;
        }

        /// <summary>
        /// Builds option objects seeded from the current fields, so it should run after settings or
        /// history have been loaded. Sliders are bounded to -1..1 and blend degree to 3..5.
        /// </summary>
        protected virtual void CreateOptions()
        {
            _tanSliderOption = new OptionDouble(_dTanSlider, -1.0, 1.0);
            _innerSliderOption = new OptionDouble(_dInnerSlider, -1.0, 1.0);
            if (AllowExtend)
                _extendOption = new OptionToggle(ExtendOn, Localization.LocalizeString("No", 2434), Localization.LocalizeString("Yes", 2435));
            if (AllowExtend)
                _continueOption = new OptionToggle(ContinueOn, Localization.LocalizeString("No", 2434), Localization.LocalizeString("Yes", 2435));
            _joinOption = new OptionToggle(_bJoin, Localization.LocalizeString("No", 2434), Localization.LocalizeString("Yes", 2435));

            _trimOption = new OptionToggle(_bTrim, Localization.LocalizeString("No", 2434), Localization.LocalizeString("Yes", 2435));

            _blendDegreeOption = new OptionInteger(_nBlendDegree, 3, 5);
        }

        /// <summary>
        /// Puts options on the prompt only for scripted runs. In other modes nothing is added and
        /// every index keeps its previous value.
        /// </summary>
        protected virtual void AddOptions(RhinoDoc doc, GetBaseClass go, RunMode mode)
        {
              // Allow users to turn on or off extension of surfaces
            if (mode == RunMode.Scripted)
            {
                _extendOptIndex = -1;
                if (AllowExtend)
                    _extendOptIndex = go.AddOptionToggle(Localization.LocalizeCommandOptionName("Extend", 2450), ref _extendOption);
                _trimOptIndex = go.AddOptionToggle(Localization.LocalizeCommandOptionName("Trim", 2451), ref _trimOption);
                _continueOptIndex = -1;
                if (AllowContinue)
                    _continueOptIndex = go.AddOptionToggle(Localization.LocalizeString("ContinueAcrossFaces", 2984), ref _continueOption);
                // The blend list is offered only while the type is below GT2, because sBlendType
                // has entries for indices 0..2 only. Degree and tangent appear only for
                // TangentExtreme, and bulge only once the degree exceeds 3.
                if (_nBlendType < (int)FilletBlendType.GT2)
                {
                    _blendOptIndex = go.AddOptionList(Localization.LocalizeCommandOptionName("BlendType", 2452), sBlendType, _nBlendType);
                    if (_nBlendType == (int)FilletBlendType.TangentExtreme)
                    {
                        _blendDegreeOptIndex = go.AddOptionInteger(Localization.LocalizeCommandOptionName("Degree", 2453), ref _blendDegreeOption);
                        _tansliderOptIndex = go.AddOptionDouble(Localization.LocalizeCommandOptionName("Tangent", 2454), ref _tanSliderOption);
                        if (_nBlendDegree > 3)
                        {
                            _innersliderOptIndex = go.AddOptionDouble(Localization.LocalizeCommandOptionName("Bulge", 2455), ref _innerSliderOption);
                        }
                    }
                }

                _joinOptIndex = go.AddOptionToggle(Localization.LocalizeString("Join", 413), ref _joinOption);
            }
        }

        private SurfaceFilletForm _form;
        /// <summary>
        /// The dialog and its view model exist only while RunCommandPreview runs interactively;
        /// ResetAll drops both.
        /// </summary>
        protected SurfaceFilletViewModel _viewModel;
        protected virtual SurfaceFilletForm CreateForm(SurfaceFilletViewModel viewModel)
        {
            return new SurfaceFilletForm(viewModel);
        }

        /// <summary>
        /// Seeds the dialog from the current fields; ExtendOn is passed so a disallowed extend
        /// shows as off.
        /// </summary>
        protected virtual SurfaceFilletViewModel CreateViewModel()
        {
            return new SurfaceFilletViewModel(_dInnerSlider, _dTanSlider, _nBlendType, _nBlendDegree, _nRailDegree, _bTrim, _bJoin, ExtendOn, _bContinueAcrossFaces, _bZebraMode);
        }
        protected virtual void SetPreviewCommandPrompt(GetBaseClass go)
        {
            go.SetCommandPrompt(Localization.LocalizeString("Press Enter when done", 2282));
        }

        protected virtual bool NeedsFinalRecalc()
        {
            return false;
        }

        /// <summary>
        /// Returning false makes RunCommandPreview print the failure message instead of committing
        /// interactive results.
        /// </summary>
        protected virtual bool FilletIsInitialized()
        {
            return true;
        }

        /// <summary>
        /// INTERACTIVE Dialog Mode
        /// </summary>
        /// <param name="doc">rhino doc</param>
        /// <param name="mode">命令调用模式</param>
        /// <param name="go"></param>
        /// <param name="bCancelOnFirstFailure"></param>
        /// <returns></returns>
        protected virtual Result RunCommandPreview(RhinoDoc doc, RunMode mode, GetOption go, bool bCancelOnFirstFailure)
        {
            if (_face0Ref != null)
                _face0Ref.Object().Select(false);
            if (_face1Ref != null)
                _face1Ref.Object().Select(false);


            // Enter, typed numbers and strings all end go.Get(). Strings let the user type the
            // test keyword handled in ProcessOptions.
            go.AcceptNothing(true);
            go.AcceptNumber(true, false);
            go.AcceptString(true);
            // Stays true during the preview and turns false just before results are added.
            IsInPreviewMode = true;
            GetResult getobjectRes;
            List<Brep>[] resBreps = new List<Brep>[2];
            var previewFillets = new List<Brep>();
            resBreps[0] = new List<Brep>();
            resBreps[1] = new List<Brep>();

            if (mode == RunMode.Interactive)
            {
                // The conduit is given this command and the two face references, and it is enabled
                // only inside this using block.
                using (var conduit = new SurfaceFilletPreviewConduit(this, doc, _face0Ref, _face1Ref))
                {
                    conduit.Enabled = true;

                    // First preview. On failure the command either quits, when
                    // bCancelOnFirstFailure is set, or stays open so options can be changed.
                    if (!ComputePreviewBreps())
                    {
                        RhinoApp.WriteLine(GetFilletFailureMessage());
                        if (bCancelOnFirstFailure)
                        {
                            ClearAllPreviewSurfaces();
                            doc.Views.Redraw();
                            SaveSettings();
                            return Result.Cancel;
                        }
                    }
                    // "Redraw" updates state of Extend/Trim option in command prompt,
                    // because EnableControls() is only called after user changes something
                    doc.Views.Redraw();

                    // Cleared so a dialog from a previous run is never reused.
                    _viewModel = null;
                    _form = null;
                    if (mode == RunMode.Interactive)
                    {
                        _viewModel = CreateViewModel();
                        // The dialog drives the command through these events: RecalcNeeded copies
                        // its values and recomputes the preview, and RecycleCommandLine restarts
                        // the prompt.
                        _viewModel.OnRecalcNeeded += ViewModel_RecalcNeeded;
                        _viewModel.OnRecycleCommandLine += ViewModel_OnRecycleCommandLine;
                        _form = CreateForm(_viewModel);
                        _form.Show(doc);
                        _form.EnableControls();
                    }

                    // in order to 1) have a dialog box and 2) be able to use snaps
                    // we need to do our own loop....
                    while (true)
                    {
                        // Each pass rebuilds the prompt; in this loop mode is Interactive, so the
                        // base AddOptions adds nothing. ProcessOptions returns true for options,
                        // strings and a recycled cancel. The loop therefore ends on Enter, a
                        // number, a plain cancel or any other result.
                        go.ClearCommandOptions();
                        go.AcceptNothing(true);
                        SetPreviewCommandPrompt(go);
                        AddOptions(doc, go, mode);
                        getobjectRes = go.Get();
                        if (!ProcessOptions(go))
                            break;

                        if (_form != null)
                            _form.EnableControls();
                    }

                    if (mode == RunMode.Interactive)
                    {
                        // Handlers are detached and the dialog is closed before results are
                        // committed or discarded.
                        _viewModel.OnRecalcNeeded -= ViewModel_RecalcNeeded;
                        _viewModel.OnRecycleCommandLine -= ViewModel_OnRecycleCommandLine;
                        _form?.DoClose();
                    }

                    // A plain cancel discards the previews but still saves the option values.
                    if (GetResult.Cancel == getobjectRes)
                    {
                        ClearAllPreviewSurfaces();

                        doc.Views.Redraw();

                        SaveSettings();

                        return Result.Cancel;
                    }
                    // The committed geometry is whatever the last ComputePreviewBreps produced;
                    // nothing is recomputed after the prompt ends.
                    resBreps[0] = _resultBreps0;
                    resBreps[1] = _resultBreps1;
                    previewFillets = _previewFillets;
                }
            }
            // Non-interactive runs skip the preview and build the fillets once, into the local
            // lists.
            if (mode != RunMode.Interactive)
            {
                CreateFillets(resBreps[0], resBreps[1], previewFillets);
            }

            // History is recorded only when recording is enabled and Trim is off.
            bool bRecord = Rhino.ApplicationSettings.HistorySettings.RecordingEnabled && !_bTrim;

            // Interactive results are committed only when the dialog was created and
            // FilletIsInitialized agrees; otherwise the failure message is printed.
            if (mode != RunMode.Interactive || _viewModel is not null && FilletIsInitialized())
            {
                IsInPreviewMode = false;

                List<Guid> objectIds = new List<Guid>();
                if (previewFillets.Count <= 0)
                {
                    RhinoApp.WriteLine(GetFilletFailureMessage());
                }
                else
                {
                    var refs = new ObjRef[] { _surfObjref0, _surfObjref1 };
                    var objAttrs = new ObjectAttributes[] { _surfAttributes0, _surfAttributes1 };

                    if (_bTrim)
                    {
                        var brepsModified = new bool[2];
                        // Same three cases as in ReplayHistory: a single input, two different
                        // objects, or one object picked twice, where only slot 0 may be deleted.
                        if (refs[1] == null)
                        {
                            brepsModified[0] = resBreps[0].Count > 0;
                        }
                        else if (refs[0].ObjectId != refs[1].ObjectId)
                        {
                            brepsModified[0] = resBreps[0].Count > 0;
                            brepsModified[1] = resBreps[1].Count > 0;
                        }
                        else
                        {
                            brepsModified[0] = resBreps[0].Count > 0;
                            brepsModified[1] = false;
                        }

                        // Without Join, each trimmed piece becomes its own object carrying the
                        // input's attributes, grips state and analysis modes. An input is deleted
                        // only if it produced pieces.
                        if (!_bJoin)
                        {
                            for (int i = 0; i < 2; i++)
                            {
                                if (resBreps[i].Count > 0)
                                {
                                    var att = objAttrs[i];
                                    // Falls back to document default attributes when none were
                                    // captured for this input.
                                    if (att is null)
                                        att = doc.CreateDefaultAttributes();
                                    var analysisModes = refs[i].Object().GetActiveVisualAnalysisModes();

                                    var gripsOn = refs[i].Object().GripsOn;
                                    for (int j = 0; j < resBreps[i].Count; j++)
                                    {
                                        var id = doc.Objects.Add(resBreps[i][j], att);
                                        var obj = doc.Objects.FindId(id);
                                        if (obj != null)
                                        {
                                            if (gripsOn)
                                            {
                                                obj.GripsOn = gripsOn;
                                            }
                                            if (analysisModes != null)
                                            {
                                                for (int v = 0; v < analysisModes.Length; v++)
                                                {
                                                    obj.EnableVisualAnalysisMode(analysisModes[v], true);
                                                }
                                            }
                                        }
                                        else if (!resBreps[i][j].IsValid)
                                        {
                                            RhinoApp.WriteLine(Localization.LocalizeString("Failed to add " + LocalName + " result to the document. The result is invalid.", 2507));
                                        }
                                    }
                                    if (brepsModified[i])
                                    {
                                        UnsafeNativeMethods.RhinoHistoryManager_DeleteObjectHelper(
                                          doc.RuntimeSerialNumber,
                                          refs[i].Object().ConstPointer());
                                        doc.Objects.Delete(refs[i], true);
                                    }
                                }
                            }
                        }
                        else
                        {
                            // With Join, the trimmed pieces of both inputs and all fillets are
                            // joined at model tolerance and added with the first input's
                            // attributes, and their ids go into objectIds.
                            var att = objAttrs[0];
                            if (att is null)
                                att = doc.CreateDefaultAttributes();

                            var breps0 = resBreps[0];
                            var breps1 = resBreps[1];
                            var breps2 = previewFillets;
                            var all_breps = new Brep[breps0.Count + breps1.Count + breps2.Count];
                            int bi = 0;
                            foreach (var brep in breps0)
                            {
                                all_breps[bi] = brep;
                                bi++;
                            }
                            foreach (var brep in breps1)
                            {
                                all_breps[bi] = brep;
                                bi++;
                            }
                            foreach (var brep in breps2)
                            {
                                all_breps[bi] = brep;
                                bi++;
                            }
                            // Each brep that JoinBreps returns becomes one document object.
                            all_breps = Brep.JoinBreps(all_breps, doc.ModelAbsoluteTolerance);
                            for (bi = 0; bi < all_breps.Length; bi++)
                            {
                                var brep = all_breps[bi];
                                var id = doc.Objects.Add(brep, att);
                                objectIds.Add(id);
                            }
                            for (int i = 0; i < 2; i++)
                            {
                               if (brepsModified[i])
                               {
                                  UnsafeNativeMethods.RhinoHistoryManager_DeleteObjectHelper(
                                    doc.RuntimeSerialNumber,
                                    refs[i].Object().ConstPointer());
                                  doc.Objects.Delete(refs[i], true);
                               }
                            }
                        }
                    }

                    // Fillets are added separately whenever Trim or Join is off; with both on they
                    // were already added as part of the joined set.
                    if (!_bTrim || (_bTrim && !_bJoin))
                    {
                        var att = doc.CreateDefaultAttributes();
                        for (int i = 0; i < previewFillets.Count; i++)
                        {
                            var id = doc.Objects.Add(previewFillets[i], att);
                            objectIds.Add(id);
                        }
                    }

                    // With Trim off, objectIds holds only the fillet ids, and all of them share
                    // this one history record.
                    if (bRecord)
                    {
                        HistoryRecord record = new HistoryRecord(this, HistoryVersion);
                        SetHistoryInfo(record, objectIds);
                        foreach (var new_id in objectIds)
                        {
                            UnsafeNativeMethods.CRhinoObject_SetHistory(doc.Objects.Find(new_id).NonConstPointer_I_KnowWhatImDoing(), record.Handle);
                        }
                    }
                }
            }
            else
            {
                RhinoApp.WriteLine(GetFilletFailureMessage());
            }

            doc.Views.Redraw();

            SaveSettings();

            // Typing test at the prompt toggles this flag. The run then writes inputs, fillets and
            // trimmed pieces to a 3dm file on separate layers, with the settings stored in its
            // string table.
            if (WriteTestCase)
            {
                string filename = "FilletSrfTest_RH_00000.3dm";
                string path = mode == RunMode.Interactive
                   ? RhinoGet.GetFileName(GetFileNameMode.Save, filename, "Save FilletSrf test case", null)
                   : RhinoGet.GetFileNameScripted(GetFileNameMode.Save, filename);

                // An existing file at the chosen path is deleted first.
                if (System.IO.File.Exists(path))
                {
                    System.IO.File.Delete(path);
                }

                Rhino.FileIO.File3dm testDoc = new Rhino.FileIO.File3dm();
                // Tolerances and units are copied so the saved case matches the document's
                // settings.
                testDoc.Settings.ModelAbsoluteTolerance = doc.ModelAbsoluteTolerance;
                testDoc.Settings.ModelAngleToleranceRadians = doc.ModelAngleToleranceRadians;
                testDoc.Settings.ModelUnitSystem = doc.ModelUnitSystem;

                var inputLayerIndex = testDoc.AllLayers.AddLayer("Input", Color.Red);
                var resultLayerIndex = testDoc.AllLayers.AddLayer("Result", Color.DarkGreen);
                var res0LayerIndex = testDoc.AllLayers.AddLayer("Trim0", Color.Lavender);
                var res1LayerIndex = testDoc.AllLayers.AddLayer("Trim1", Color.Lavender);
                var inputAtt = new ObjectAttributes() { LayerIndex = inputLayerIndex };
                var resultAtt = new ObjectAttributes() { LayerIndex = resultLayerIndex };
                var res0Att = new ObjectAttributes() { LayerIndex = res0LayerIndex };
                var res1Att = new ObjectAttributes() { LayerIndex = res1LayerIndex };
                SaveInputGeometry(testDoc.Objects, testDoc.Strings, inputAtt);
                foreach (Brep srf in previewFillets)
                {
                    if (srf != null)
                        testDoc.Objects.AddBrep(srf, resultAtt);
                }
                foreach (Brep res0 in resBreps[0])
                {
                    if (res0 != null)
                        testDoc.Objects.AddBrep(res0, res0Att);
                }
                foreach (Brep res1 in resBreps[1])
                {
                    if (res1 != null)
                        testDoc.Objects.AddBrep(res1, res1Att);
                }
                SaveStringSettings(testDoc.Strings);
                testDoc.Write(path, new Rhino.FileIO.File3dmWriteOptions() { Version = 9 });
                testDoc.Dispose();
            }

            return Result.Success;
        }

        protected bool WriteTestCase { get; set; }

        /// <summary>
        /// Applies one prompt result to the fields and returns true when the caller should prompt
        /// again. An option result updates the field whose stored index matches; an unknown index
        /// returns false. Any string returns true, and test toggles WriteTestCase. A cancel returns
        /// true only once after a recycle request.
        /// </summary>
        protected virtual bool ProcessOptions(GetBaseClass go)
        {
            if (go.Result() == GetResult.Option)
            {
                var index = go.Option().Index;
                if (AllowExtend && index == _extendOptIndex)
                    _bExtend = _extendOption.CurrentValue;
                else if (AllowContinue && index == _continueOptIndex)
                    _bContinueAcrossFaces = _continueOption.CurrentValue;
                else if (index == _trimOptIndex)
                    _bTrim = _trimOption.CurrentValue;
                else if (index == _blendOptIndex)
                    _nBlendType = go.Option().CurrentListOptionIndex;
                else if (index == _blendDegreeOptIndex)
                    _nBlendDegree = _blendDegreeOption.CurrentValue;
                else if (index == _tansliderOptIndex)
                    _dTanSlider = _tanSliderOption.CurrentValue;
                else if (index == _innersliderOptIndex)
                    _dInnerSlider = _innerSliderOption.CurrentValue;
                else if (index == _joinOptIndex)
                    _bJoin = _joinOption.CurrentValue;
                else
                    return false;

                return true;
            }
            else if (go.Result() == GetResult.String)
            {
                if (go.StringResult().Equals("test", StringComparison.OrdinalIgnoreCase))
                {
                    WriteTestCase = !WriteTestCase;
                }
                return true;
            }
            else if (go.Result() == GetResult.Cancel && _bRecyclingCommandLine)
            {
                _bRecyclingCommandLine = false;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Drops option objects and marks every index as not on the prompt, so a stale index cannot
        /// match a newly added option in ProcessOptions.
        /// </summary>
        protected virtual void ResetOptions()
        {
            _tanSliderOption = null;
            _innerSliderOption = null;
            _extendOption = null;
            _trimOption = null;
            _blendDegreeOption = null;
            _extendOptIndex = -1;
            _continueOptIndex = -1;
            _joinOptIndex = -1;
            _trimOptIndex = -1;
            _blendOptIndex = -1;
            _tansliderOptIndex = -1;
            _innersliderOptIndex = -1;
            _blendDegreeOptIndex = -1;
        }

        /// <summary>
        /// Prompts for one surface and re-prompts while options or strings are chosen, then records
        /// the picked face through GetSurfaceInfo. Anything other than an object result, or no
        /// object, gives Cancel; a pick GetSurfaceInfo cannot use gives Failure.
        /// </summary>
        protected Result GetSurface(string prompt, RhinoDoc doc, GetObject go, RunMode mode, out ObjRef faceRef, out BrepFace face, out Point2d faceSelPt, out ObjRef objRef, out ObjectAttributes objAtt)
        {
            faceRef = null;
            faceSelPt = Point2d.Unset;
            face = null;
            objRef = null;
            objAtt = null;

            go.GeometryFilter = ObjectType.Surface;
            go.SetCommandPrompt(prompt);
            GetResult getobjectRes;
            do
            {
                // clear option before adding them, because Preview runs for multiple objects
                // eg, select 2 surfaces & 2 polysurfaces, Extend/ Trim etc options appear multiple times
                go.ClearCommandOptions();
                AddOptions(doc, go, mode);
                getobjectRes = go.Get();
            }
            while (ProcessOptions(go));

            if (getobjectRes != GetResult.Object || go.ObjectCount < 1)
            {
                return Result.Cancel;
            }

            if (GetSurfaceInfo(go, out faceRef, out face, out faceSelPt, out objRef, out objAtt) != Result.Success)
            {
                return Result.Failure;
            }

            return Result.Success;
        }

        /// <summary>
        /// Like GetSurface, but picks one or more curves and joins them through GetCurveInfo.
        /// Picked objects stay selected on exit, and preselected objects are kept on entry.
        /// </summary>
        protected Result GetCurve(string prompt, RhinoDoc doc, GetObject go, RunMode mode, double tolerance, out Curve curve, out double curveSelPt, out ObjRef[] objRefs)
        {
            curveSelPt = double.NaN;
            curve = null;
            objRefs = null;

            go.GeometryFilter = ObjectType.Curve;
            go.SetCommandPrompt(prompt);
            go.EnableUnselectObjectsOnExit(false);
            go.EnableClearObjectsOnEntry(false);
            GetResult getobjectRes;
            do
            {
                // clear option before adding them, because Preview runs for multiple objects
                // eg, select 2 surfaces & 2 polysurfaces, Extend/ Trim etc options appear multiple times
                go.ClearCommandOptions();
                AddOptions(doc, go, mode);
                // GetMultiple(1, 0) requires at least one curve and sets no upper limit.
                getobjectRes = go.GetMultiple(1, 0);
            }
            while (ProcessOptions(go));

            if (getobjectRes != GetResult.Object || go.ObjectCount < 1)
            {
                return Result.Cancel;
            }

            var tol = tolerance;
            if (GetCurveInfo(go, tol, out curve, out curveSelPt, out objRefs) != Result.Success)
            {
                return Result.Failure;
            }

            return Result.Success;
        }

        /// <summary>
        /// Returns the command to its unpicked state: options, faces, pick points, document,
        /// previews and dialog. Preview lists are disposed before they are dropped.
        /// </summary>
        protected virtual void ResetAll()
        {
            ResetOptions();

            _face0Ref = null;
            _face1Ref = null;
            _face0 = null;
            _face1 = null;
            _face0SelPt = Point2d.Unset;
            _face1SelPt = Point2d.Unset;
            _doc = null;

            ClearPreviewFillets();
            _previewFillets = null;
            ClearPreviewInputBreps();
            _previewBreps0 = null;
            _previewBreps1 = null;

            _viewModel = null;
            _form = null;

            DisposeFillet();
        }

        /// <summary>
        /// Disposes every Brep in the list and empties it; a null list is ignored. Because the
        /// preview lists share Breps with the result lists, anything disposed here must not be
        /// committed afterwards.
        /// </summary>
        private void DisposeAndClearBrepList(List<Brep> breps)
        {
            if (breps == null)
                return;
            // dispose breps owned by Brep Lists
            for (var i = 0; i < breps.Count; i++)
            {
                breps[i].Dispose();
                breps[i] = null;
            }
            breps.Clear();
        }

        protected void DisposeFillet()
        {
        }

        /// <summary>
        /// Used on the cancel paths of RunCommandPreview, where the previews are discarded.
        /// </summary>
        protected void ClearAllPreviewSurfaces()
        {
            ClearPreviewInputBreps();
            ClearPreviewFillets();
        }

        protected void ClearPreviewInputBreps()
        {
            DisposeAndClearBrepList(_previewBreps0);
            DisposeAndClearBrepList(_previewBreps1);
        }

        protected void ClearPreviewFillets()
        {
            DisposeAndClearBrepList(_previewFillets);
        }

        #region Settings
        /// <summary>
        /// Loads persisted options and clamps each to the range its option accepts: blend type
        /// 0..3, blend degree 3..5, rail degree 3 or 5, sliders -1..1. Example: a stored rail
        /// degree of 4 becomes 3, and a tangent slider of 1.7 becomes 1.0. Extend is forced false
        /// when not allowed.
        /// </summary>
        protected virtual void GetSettings()
        {
            _bTrim = Settings.GetBool("Trim", true);
            _bExtend = AllowExtend ? Settings.GetBool("Extend", true) : false;
            _nBlendType = Settings.GetInteger("BlendType", (int)FilletBlendType.Normal);
            if ((_nBlendType > 3) || (_nBlendType < 0))
                _nBlendType = (int)FilletBlendType.Normal;
            _nBlendDegree = Settings.GetInteger("BlendDegree", 3);
            if ((_nBlendDegree < 3) || (_nBlendDegree > 5))
                _nBlendDegree = 3;
            _nRailDegree = Settings.GetInteger("RailDegree", 3);
            if (_nRailDegree != 3 && _nRailDegree != 5)
                _nRailDegree = 3;

            _dTanSlider = Settings.GetDouble("TanSlider", 0.0);
            if (_dTanSlider < -1.0)
                _dTanSlider = -1.0;
            if (_dTanSlider > 1.0)
                _dTanSlider = 1.0;
            _dInnerSlider = Settings.GetDouble("InnerSlider", 0.0);
            if (_dInnerSlider < -1.0)
                _dInnerSlider = -1.0;
            if (_dInnerSlider > 1.0)
                _dInnerSlider = 1.0;


            _bAutoPreview = Settings.GetBool("AutoPreview", true);
            _bContinueAcrossFaces = Settings.GetBool("ContinueAcrossFaces", false);
            _bJoin = Settings.GetBool("Join", false);
        }

        /// <summary>
        /// Writes the options as text into a test file's string table. Out-of-range values are
        /// corrected in the fields themselves before writing, and any rail degree in 3..5 is kept
        /// here.
        /// </summary>
        protected virtual void SaveStringSettings(Rhino.FileIO.File3dmStringTable t)
        {
            t.SetString("CommandName", EnglishName);
            t.SetString("Trim", _bTrim.ToString());
            t.SetString("Extend", ExtendOn.ToString());
            if ((_nBlendType > 3) || (_nBlendType < 0))
                _nBlendType = (int)FilletBlendType.Normal;
            t.SetString("BlendType", _nBlendType.ToString());
            if ((_nBlendDegree < 3) || (_nBlendDegree > 5))
                _nBlendDegree = 3;
            t.SetString("BlendDegree", _nBlendDegree.ToString());
            if ((_nRailDegree < 3) || (_nRailDegree > 5))
                _nRailDegree = 3;
            t.SetString("RailDegree", _nRailDegree.ToString());
            t.SetString("TanSlider", _dTanSlider.ToString());
            t.SetString("InnerSlider", _dInnerSlider.ToString());
            t.SetString("ContinueAcrossFaces", _bContinueAcrossFaces.ToString());
            t.SetString("Join", _bJoin.ToString());
        }

        /// <summary>
        /// Persists the options, first correcting out-of-range values in place, so the fields can
        /// change as a side effect. RunCommandPreview calls this on each of its exits.
        /// </summary>
        protected virtual void SaveSettings()
        {
            Settings.SetBool("Trim", _bTrim);
            Settings.SetBool("Extend", ExtendOn);
            if ((_nBlendType > 3) || (_nBlendType < 0))
                _nBlendType = (int)FilletBlendType.Normal;
            Settings.SetInteger("BlendType", _nBlendType);
            if ((_nBlendDegree < 3) || (_nBlendDegree > 5))
                _nBlendDegree = 3;
            Settings.SetInteger("BlendDegree", _nBlendDegree);
            if ((_nRailDegree < 3) || (_nRailDegree > 5))
                _nRailDegree = 3;
            Settings.SetInteger("RailDegree", _nRailDegree);
            Settings.SetDouble("TanSlider", _dTanSlider);
            Settings.SetDouble("InnerSlider", _dInnerSlider);

            Settings.SetBool("AutoPreview", _bAutoPreview);
            Settings.SetBool("ContinueAcrossFaces", _bContinueAcrossFaces);
            Settings.SetBool("Join", _bJoin);
        }

        /// <summary>
        /// Adds each face's whole brep to the test file and records its object id, face index and
        /// pick point as strings. When both faces come from one object, its brep is added once and
        /// Face1Id reuses Face0's id.
        /// </summary>
        protected virtual void SaveInputGeometry(Rhino.FileIO.File3dmObjectTable t, Rhino.FileIO.File3dmStringTable s, ObjectAttributes inp)
        {
            Guid face0Id = Guid.Empty;
            if (_face0 is not null)
            {
                face0Id = t.AddBrep(_face0.Brep, inp);
                s.SetString("Face0Id", face0Id.ToString());
                s.SetString("Face0", _face0.FaceIndex.ToString());
                s.SetString("Face0SelPt", _face0SelPt.ToString());
            }
            if (_face1 is not null)
            {
                Guid face1Id = face0Id;
                if (_face0Ref.ObjectId != _face1Ref.ObjectId)
                {
                    face1Id = t.AddBrep(_face1.Brep, inp);
                }
                s.SetString("Face1Id", face1Id.ToString());
                s.SetString("Face1", _face1.FaceIndex.ToString());
                s.SetString("Face1SelPt", _face1SelPt.ToString());
            }
        }

        #endregion Settings
        /// <summary>
        /// Recomputes the preview: creates or empties all five lists, runs CreateFillets into the
        /// result lists, then mirrors them into the preview lists. If there is no fillet, Trim is
        /// off, or either side produced no pieces, the untrimmed input brep fills each empty side.
        /// The second is skipped when it is the same geometry as the first, as when one surface is
        /// picked twice.
        /// </summary>
        protected virtual bool ComputePreviewBreps()
        {
            // Clear only drops references here; it does not dispose, unlike ClearPreviewFillets.
            if (_previewFillets == null)
                _previewFillets = new List<Brep>();
            else
                _previewFillets.Clear();

            if (_previewBreps0 == null)
                _previewBreps0 = new List<Brep>();
            else
                _previewBreps0.Clear();
            if (_previewBreps1 == null)
                _previewBreps1 = new List<Brep>();
            else
                _previewBreps1.Clear();

            if (_resultBreps0 == null)
                _resultBreps0 = new List<Brep>();
            else
                _resultBreps0.Clear();
            if (_resultBreps1 == null)
                _resultBreps1 = new List<Brep>();
            else
                _resultBreps1.Clear();

            bool rc = CreateFillets(_resultBreps0, _resultBreps1, _previewFillets);

            _previewBreps0.AddRange(_resultBreps0);
            _previewBreps1.AddRange(_resultBreps1);

            if (_previewFillets.Count <= 0 || _bTrim == false || _previewBreps0.Count < 1 || _previewBreps1.Count < 1)
            {
                var b0 = _face0Ref?.Face().Brep;
                // The null-conditional leaves b1 null for single-face input, so side 1 stays
                // empty.
                var b1 = _face1Ref?.Face().Brep;

                if (b0 != null && _previewBreps0.Count < 1)
                    _previewBreps0.Add(b0);
                if (!GeometryBase.GeometryReferenceEquals(b0, b1) && b1 != null && _previewBreps1.Count < 1)
                    _previewBreps1.Add(b1);
            }
            return rc;
        }

        private int RailDegree
        {
            get
            {
                return _nRailDegree;
            }
            set
            {
                switch (value)
                {
                    case 3:
                    case 5:
                        _nRailDegree = value;
                        break;
                    default:
                        _nRailDegree = 3;
                        break;
                }
            }
        }

        #region Events
        /// <summary>
        /// Posting a cancel ends the pending go.Get(). With the flag set, ProcessOptions treats it
        /// as a request to rebuild the prompt rather than as the user cancelling.
        /// </summary>
        protected void ViewModel_OnRecycleCommandLine(object sender, EventArgs e)
        {
            _bRecyclingCommandLine = true;
            RhinoApp.PostCancelEvent(RhinoDoc.ActiveDoc.RuntimeSerialNumber);
        }

        /// <summary>
        /// Copies every dialog value into the fields, recomputes the preview, and refreshes the
        /// controls and views. Extend and Trim are re-read only when either differs from the
        /// dialog, and Extend and ContinueAcrossFaces stay false when not allowed.
        /// </summary>
        protected virtual void ViewModel_RecalcNeeded(object sender, EventArgs e)
        {
            SurfaceFilletViewModel vm = (SurfaceFilletViewModel)sender;
            _dTanSlider = vm.TanSlider;
            _dInnerSlider = vm.InnerSlider;
            _nBlendType = vm.BlendType;
            _nBlendDegree = vm.BlendDegree;
            _nRailDegree = vm.RailDegree;
            if ((_bTrim != vm.Trim) || ExtendOn != vm.Extend)
            {
                _bExtend = AllowExtend ? vm.Extend : false;
                _bTrim = vm.Trim;
            }
            _bJoin = vm.Join;
            if (_bContinueAcrossFaces != vm.ContinueAcrossFaces)
            {
                _bContinueAcrossFaces = AllowContinue ? vm.ContinueAcrossFaces : false;
            }
            ComputePreviewBreps();
            if (_form != null)
            {
                _form.EnableControls();
            }
            _doc.Views.Redraw();
        }
        #endregion
    }
}
