/*
 * Backs an interactive or scripted fill-surface command. It wraps a FillSrfModel, exposes its
 * settings as clamped properties that raise change notifications, and builds a variational patch
 * from the model's curve and point constraints. Changes to watched settings pass through the
 * RaisePropertyChanged override, which cancels any running build, clears Patch and starts a
 * one-shot timer. The timer's callback then calls CreateResult on the UI thread. Picking
 * constraints runs a select command and then AnalyzeSelectedBoundaryCurves, which drops
 * overlapping curves, trims curve domains and narrows the domain choices. In interactive mode,
 * document events keep the constraint set in step with deletions and undeletions, and Dispose must
 * run to detach those static handlers.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using Rhino;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime.Notifications;
using Rhino.UI;

namespace Commands.Commands.FillSrf
{
    /// <summary>
    /// Implements IDisposable because interactive instances subscribe to static RhinoDoc and
    /// RhinoObject events. Those subscriptions keep the instance reachable until Dispose removes
    /// them.
    /// </summary>
    internal class FillSrfViewModel : CommandViewModel, IDisposable
    {
        /// <summary>
        /// Non-null only while a rebuild is scheduled and its callback has not finished.
        /// RaisePropertyChanged ignores watched properties during that window, so the changes a
        /// build makes to its own properties cannot schedule another build.
        /// </summary>
        private Timer _timer;
        /// <summary>
        /// Due time for the one-shot timer, so the rebuild runs just after the change that
        /// triggered it returns.
        /// </summary>
        private const int _timeSpanMilliseconds = 1;
        /// <summary>
        /// Remembers the input surface when its object is deleted, so an undelete of the same
        /// object id can restore it in OnAddRhinoObject.
        /// </summary>
        private ObjRef _deletedInputSurface;
        /// <summary>
        /// Backing value for UIEnabled; CreateResult turns it off for the length of a build.
        /// </summary>
        private bool _uiEnabled { get; set; } = true;
        /// <summary>
        /// Backing value for UIVisible; it is turned off while a pick command runs.
        /// </summary>
        private bool _uiVisible { get; set; } = true;
        /// <summary>
        /// Backing value for CanSelect; AddConstraints turns it off while its select command runs.
        /// </summary>
        private bool _canSelect { get; set; } = true;
        /// <summary>
        /// Backing value for CanSelectSurf; AddInputSurface turns it off while the surface pick
        /// runs.
        /// </summary>
        private bool _canSelectSurf { get; set; } = true;
        /// <summary>
        /// Backing value for Preview; no rebuild is scheduled while it is false.
        /// </summary>
        private bool _preview { get; set; } = true;
        /// <summary>
        /// Constraints whose objects were deleted from the document. They wait here until an object
        /// with the same id is added or undeleted, and are then re-added as refreshed copies.
        /// </summary>
        private HashSet<ObjRefContinuity> _deletedConstraints = new HashSet<ObjRefContinuity>();
        /// <summary>
        /// Set for the whole of AnalyzeSelectedBoundaryCurves. While it is true,
        /// StartTimerForCreateResult and CreateResult do nothing, so the Domain and DomainChoices
        /// changes made by the analysis clear Patch but start no build.
        /// </summary>
        private bool _analyzingCurves;

        #region PublicProperties

        // Which settings to observe for changes
        private string[] m_props = { "Refinements", "Stiffness", "UVRotation", "Domain", "Degree", "SpansU", "SpansV", "Tol", "ATol", "ITol", "TrimEnds", "Preview", "PerformRefinements", "InputSurface" };

        /// <summary>
        /// Display names for three domains. Any other RhinoVariationalDomain value has no entry, so
        /// DomainChoiceNames leaves it out and SelectedDomainString returns null for it.
        /// </summary>
        private IDictionary<RhinoVariationalDomain, string> _domainChoiceNames = new Dictionary<RhinoVariationalDomain, string>
        {
            {RhinoVariationalDomain.Projected, LOC.STR("Projected")},
            {RhinoVariationalDomain.Molded, LOC.STR("Molded")},
            {RhinoVariationalDomain.Untrimmed, LOC.STR("Untrimmed")}
        };
        
        /// <summary>
        /// Starts as every RhinoVariationalDomain value, boxed as object.
        /// AnalyzeSelectedBoundaryCurves replaces it with two or three choices.
        /// </summary>
        private IList<object> domainChoices = new List<object>(Enum.GetValues(typeof(RhinoVariationalDomain)).Cast<object>());
        private Brep m_patch;
        private string m_warning;
        private string m_error;
        /// <summary>
        /// Backing value for MultiThreading, which is passed to CreateVariationalPatch.
        /// </summary>
        private bool _multiThreading = true;
        /// <summary>
        /// Id of the object updated by ReplayHistoryRecord; SwapUserData reads it on the next Idle
        /// and then resets it to Guid.Empty.
        /// </summary>
        private Guid _objId = Guid.Empty;
        
        private FillSrfModel _model;
        public FillSrfModel Model => _model;
        
        /// <summary>
        /// Fixed at construction. Interactive mode hooks the document events and gives builds a
        /// command prompt.
        /// </summary>
        public RunMode Mode { get; }

        /// <summary>
        /// An existing patch being edited. Reset shows this object again and then drops the
        /// reference.
        /// </summary>
        public ObjRef InputPatch { get; internal set; }
        
        /// <summary>
        /// Setting null also clears the four continuity result flags, so the UI never shows results
        /// for a patch that is gone. Patch is not a watched name, so assigning it schedules no
        /// rebuild.
        /// </summary>
        public Brep Patch
        {
            get => m_patch;
            set
            {
                m_patch = value;
                if (m_patch == null)
                {
                    G0Internal = G0 = G1 = G2 = null;
                }
                RaisePropertyChanged(nameof(Patch));
            }
        }

        /// <summary>
        /// A non-empty value is also echoed to the command line. CreateResult empties it before
        /// each build and then sets it from the build's output.
        /// </summary>
        public string Warning
        {
            get => m_warning;
            private set
            {
                m_warning = value;
                RaisePropertyChanged(nameof(Warning));
                if(!string.IsNullOrEmpty(m_warning))
                    RhinoApp.WriteLine(m_warning);
            }
        }

        /// <summary>
        /// Same behaviour as Warning, fed by the curve-input step or the patch build.
        /// </summary>
        public string Error
        {
            get => m_error;
            private set
            {
                m_error = value;
                RaisePropertyChanged(nameof(Error));
                if (!string.IsNullOrEmpty(m_error))
                    RhinoApp.WriteLine(m_error);
            }
        }

        /// <summary>
        /// Copy of the model made by ReplayHistoryRecord. SwapUserData attaches it to the replayed
        /// object and then drops it.
        /// </summary>
        private FillSrfModel _model2;
        
        #region Constraints
        
        /// <summary>
        /// Result flags are stored on the model and are null when not evaluated. None of them is a
        /// watched name, so setting them never triggers a rebuild.
        /// </summary>
        public bool? G0
        {
            get => Model.G0;
            set
            {
                Model.G0 = value;
                RaisePropertyChanged("G0");
            }
        }

        public bool? G1
        {
            get => Model.G1;
            set
            {
                Model.G1 = value;
                RaisePropertyChanged("G1");
            }
        }

        public bool? G2
        {
            get => Model.G2;
            set
            {
                Model.G2 = value;
                RaisePropertyChanged("G2");
            }
        }

        public bool? G0Internal
        {
            get => Model.G0int;
            set
            {
                Model.G0int = value;
                RaisePropertyChanged("G0Internal");
            }
        }
        
        /// <summary>
        /// Static, so the value is shared by every instance and kept between runs, starting at G1.
        /// The setter raises no notification.
        /// </summary>
        public static FillSrfContinuity NextContinuity
        {
            get => _nextContinuity;
            set
            {
                if (_nextContinuity != value)
                {
                    _nextContinuity = value;
                }
            }
        }

        private static FillSrfContinuity _nextContinuity { get; set; } = FillSrfContinuity.G1;
        
        /// <summary>
        /// Stores c as NextContinuity, then sets it on every existing constraint whose ObjRef
        /// component index type equals type. Constraints of other component types keep their
        /// continuity. The loop runs inside a SuspendCollectionChangedNotifications scope on
        /// Constraints.
        /// </summary>
        public void SetConstraintsContinuity(ComponentIndexType type, FillSrfContinuity c)
        {
            NextContinuity = c;
            using (var notifications = new SuspendCollectionChangedNotifications<ObjRefContinuity>(Constraints, true))
            {
                foreach (var objRefContLink in Constraints)
                {
                    if (objRefContLink.ObjRef.GeometryComponentIndex.ComponentIndexType == type)
                    {
                        objRefContLink.Continuity = c;
                    }
                }
            }
        }
        #endregion

        #endregion
        /// <summary>
        /// When editing an existing patch, the analysis runs first to restore the domain choices
        /// for its curves. Patch is assigned last: the analysis may set Domain, whose notification
        /// clears Patch, so setting it earlier would lose it.
        /// </summary>
        public FillSrfViewModel(FillSrfModel model, RhinoDoc doc, RunMode mode, ObjRef inputPatch = null) : base(doc)
        {
            _model = model;
            Mode = mode;
            InputPatch = inputPatch;
            if (inputPatch != null)
            {
                // The analysis narrows the domain choices to the input; the patch keeps the domain
                // it was made with.
                var storedDomain = Model.Domain;
                AnalyzeSelectedBoundaryCurves(true);
                Model.Domain = storedDomain;
                Patch = inputPatch.Brep();
            }
            // Dispose removes these handlers in every mode. Removing a handler that was never
            // added has no effect in .NET.
            if (mode == RunMode.Interactive)
            {
                RhinoDoc.DeleteRhinoObject += OnDeleteRhinoObject;
                RhinoDoc.AddRhinoObject += OnAddRhinoObject;
                // Undelete shares the add handler, so undoing a deletion brings back the
                // constraints and input surface that OnDeleteRhinoObject set aside.
                RhinoDoc.UndeleteRhinoObject += OnAddRhinoObject;
                RhinoObject.AnalysisModeChanged += OnAnalysisModeChanged;
                Model.ConstraintObjectRefs.CollectionChanged += OnConstraintsCollectionChanged;
            }
        }
        
        /// <summary>
        /// Raises the VisualAnalysisMode notification at most once per event, and only when the
        /// changed object is a constraint in the same document, matched by runtime serial number
        /// and object id. That name is not watched, so no rebuild follows.
        /// </summary>
        private void OnAnalysisModeChanged(object sender, RhinoObjectAnalysisModeChangedEventArgs e)
        {
            foreach (var ctx in AllConstraints)
            {
                if (ctx.ObjRef.Document.RuntimeSerialNumber == e.DocumentSerialNumber)
                {
                    if (ctx.ObjRef.ObjectId == e.ObjectId)
                    {
                        RaisePropertyChanged(nameof(VisualAnalysisMode));
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Returns the first active analysis mode found across constraint objects in visual
        /// analysis mode, in constraint order. mode stays null and the result is false when none
        /// qualify.
        /// </summary>
        public bool VisualAnalysisMode(out VisualAnalysisMode mode)
        {
            mode = null;
            if (AllConstraints.Any(o => o.ObjRef?.Object()?.InVisualAnalysisMode() == true))
            {
                mode = AllConstraints.Select(o => o.ObjRef.Object()).Where(o => o.InVisualAnalysisMode()).SelectMany(o => o.GetActiveVisualAnalysisModes()).FirstOrDefault();
                return mode != null;
            }
            return false;
        }

        /// <summary>
        /// Reset cancels any build and clears constraints and the input surface. Detaching the
        /// handlers afterwards means the clearing still passes through
        /// OnConstraintsCollectionChanged.
        /// </summary>
        public void Dispose()
        {
            Reset();
            RhinoDoc.DeleteRhinoObject -= OnDeleteRhinoObject;
            RhinoDoc.AddRhinoObject -= OnAddRhinoObject;
            RhinoDoc.UndeleteRhinoObject -= OnAddRhinoObject;
            RhinoObject.AnalysisModeChanged -= OnAnalysisModeChanged;
            Model.ConstraintObjectRefs.CollectionChanged -= OnConstraintsCollectionChanged;
        }

        /// <summary>
        /// Does nothing during analysis or while a timer is already pending. Redraw stays disabled
        /// from here until the callback turns it back on, so views do not repaint between the
        /// change and the rebuild. The period is Timeout.Infinite, so the timer fires once.
        /// </summary>
        private void StartTimerForCreateResult()
        {
            if (_analyzingCurves)
            {
                return;
            }
            if(_timer == null)
            {
                Document.Views.RedrawEnabled = false;
                _timer = new Timer(CreateResultOnTimerElapsed, null, _timeSpanMilliseconds, Timeout.Infinite);
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread, so all document and UI work is sent to the UI thread.
        /// Redraw is re-enabled even when there are no constraints and no build is queued.
        /// </summary>
        private void CreateResultOnTimerElapsed(object state)
        {
            RhinoApp.InvokeOnUiThread(() => Document.Views.RedrawEnabled = true);
            if (HasConstraints)
            {
                RhinoApp.InvokeOnUiThread(() =>
                {
                    Patch = CreateResult();
                    RaisePropertyChanged(nameof(HasConstraints));
                    Document?.Views.Redraw();
                });
            }
            _timer = null;
        }

        /// <summary>
        /// Any add, remove or clear of constraints discards the current patch. A rebuild is
        /// scheduled first when constraints remain and Preview is on.
        /// </summary>
        private void OnConstraintsCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            if (HasConstraints && Preview)
            {
                StartTimerForCreateResult();
            }
            Patch = null;
        }

        /// <summary>
        /// Restores the input surface as a new ObjRef on the added object's document with its old
        /// component index. Matching pending constraints are re-added through DuplicateRefresh and
        /// then dropped from the pending set. The AddRange fires a collection change, which
        /// schedules a rebuild.
        /// </summary>
        private void OnAddRhinoObject(object sender, RhinoObjectEventArgs e)
        {
            if (_deletedInputSurface != null && _deletedInputSurface.ObjectId == e.ObjectId)
            {
                InputSurface = new ObjRef(e.TheObject.Document, _deletedInputSurface.ObjectId, _deletedInputSurface.GeometryComponentIndex);
            }

            Model.ConstraintObjectRefs.AddRange(_deletedConstraints.Where(o => o.ObjRef.ObjectId == e.ObjectId).Select(o => o.DuplicateRefresh(Document)));
            _deletedConstraints.RemoveWhere(o => o.ObjRef.ObjectId == e.ObjectId);
        }

        /// <summary>
        /// Matches are collected into a list first and removed in one RemoveRange afterwards.
        /// Removing inside the foreach would change the set that the Where query is still
        /// enumerating.
        /// </summary>
        private void OnDeleteRhinoObject(object sender, RhinoObjectEventArgs e)
        {
            var removedRefs = new List<ObjRefContinuity>();
            
            foreach (var models in Model.ConstraintObjectRefs.Where(o => o.ObjRef.ObjectId == e.ObjectId))
            {
                _deletedConstraints.Add(models);
                removedRefs.Add(models);
            }

            Model.ConstraintObjectRefs.RemoveRange(removedRefs);
            
            // Clearing InputSurface raises a watched property, so the patch is dropped and, with
            // constraints and Preview on, rebuilt without that surface.
            if (InputSurface != null && InputSurface.ObjectId == e.ObjectId)
            {
                _deletedInputSurface = InputSurface;
                InputSurface = null;
            }
        }
        
        /// <summary>
        /// The base notification always goes out first. For watched names, a Tol change re-runs the
        /// curve analysis because intersections and sorting depend on it. Any running build is then
        /// cancelled and Patch cleared, except for Preview. Example: turning Preview off keeps the
        /// patch and schedules nothing. Turning it on with Patch null and constraints present
        /// schedules a rebuild.
        /// </summary>
        protected override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
            
            if (_timer != null)
            {
                return;
            }
            if (m_props.Contains(propertyName))
            {
                if (propertyName.Equals(nameof(Tol)))
                {
                    AnalyzeSelectedBoundaryCurves(true);
                }
                CancelableTask?.Cancel();
                if (propertyName != nameof(Preview)) // Keep the preview
                {
                    Patch = null;
                }
                if (Patch == null && HasConstraints && Preview)
                {
                    StartTimerForCreateResult();
                }
            }
        }

        /// <summary>
        /// UIVisible, UIEnabled, CanSelect and CanSelectSurf raise their notification even when the
        /// value is unchanged, so bound controls refresh on every assignment.
        /// </summary>
        public bool UIVisible
        {
            get => _uiVisible;
            set
            {
                if (_uiVisible != value)
                {
                    _uiVisible = value;
                }
                RaisePropertyChanged(nameof(UIVisible));
            }
        }
        
        public bool UIEnabled
        {
            get => _uiEnabled;
            set
            {
                if (_uiEnabled != value)
                {
                    _uiEnabled = value;
                }
                RaisePropertyChanged(nameof(UIEnabled));
            }
        }
        
        public bool CanSelect
        {
            get => _canSelect;
            set
            {
                if (_canSelect != value)
                {
                    _canSelect = value;
                }
                RaisePropertyChanged(nameof(CanSelect));
            }
        }
        
        public bool CanSelectSurf
        {
            get => _canSelectSurf;
            set
            {
                if (_canSelectSurf != value)
                {
                    _canSelectSurf = value;
                }
                RaisePropertyChanged(nameof(CanSelectSurf));
            }
        }

        // Tolerance
        [RhinoNumber(1, MinValue = RhinoMath.ZeroTolerance, NameProperty = nameof(TolName), PromptProperty = nameof(TolPrompt))]
        public double Tol
        {
            // Model tolerance. A change re-runs the curve analysis and is also used for
            // intersections, curve sorting, loop closing and the patch build.
            get => Model.Tolerance;
            set
            {
                if(Model.Tolerance != value)
                {
                    // The comparison is made before clamping to 1e-7..100. Example: with 100
                    // stored, setting 500 still stores 100 and raises the notification.
                    Model.Tolerance = RhinoMath.Clamp(value, 1e-07, 100.0);
                    RaisePropertyChanged(nameof(Tol));
                }
            }
        }

        public string TolName => LOC.STR("Tolerance");

        public string TolPrompt => LOC.STR("Postional tolerance:");

        // Angle Tolerance
        [RhinoNumber(2, MinValue = 0.0, MaxValue = 180.0, NameProperty = nameof(ATolName), PromptProperty = nameof(ATolPrompt))]
        public double ATol
        {
            // Stored in degrees; converted to radians before each CreateVariationalCurveInput and
            // CreateVariationalPatch call.
            get => Model.AngleTolerance;
            set
            {
                if(Model.AngleTolerance != value)
                {
                    // The lower clamp is 0.1 although the prompt's minimum is 0, so entering 0
                    // stores 0.1.
                    Model.AngleTolerance = RhinoMath.Clamp(value, 0.1, 180.0);
                    RaisePropertyChanged(nameof(ATol));
                }
            }
        }

        public string ATolName => LOC.STR("AngleTolerance");

        public string ATolPrompt => LOC.STR("Set angle tolerance in degrees:");
        
        // Internal Tolerance
        [RhinoNumber(3, MinValue = 1e-07, MaxValue = 100.0, NameProperty = nameof(ITolName), PromptProperty = nameof(ITolPrompt))]
        public double ITol
        {
            // Passed as the internal tolerance argument of CreateVariationalPatch.
            get => Model.InternalTolerance;
            set
            {
                if(Model.InternalTolerance != value)
                {
                    // Same 1e-7..100 range as Tol, matching the prompt's limits.
                    Model.InternalTolerance = RhinoMath.Clamp(value, 1e-07, 100.0);
                    RaisePropertyChanged(nameof(ITol));
                }
            }
        }

        public string ITolName => LOC.STR("InternalTolerance");

        public string ITolPrompt => LOC.STR("Set internal tolerance:");

        // Stiffness
        [RhinoNumber(10, MinValue = 0.0, MaxValue = 100.0, NameProperty = nameof(StiffnessName), PromptProperty = nameof(StiffnessPrompt))]
        public double Stiffness
        {
            // Stiffness is not clamped here, and the notification goes out even when the value is
            // unchanged.
            get => Model.Stiffness;
            set
            {
                Model.Stiffness = value;
                RaisePropertyChanged("Stiffness");
            }
        }

        public string StiffnessName => LOC.STR("Stiffness");

        public string StiffnessPrompt => LOC.STR("Set stiffness [0..100]");

        // Control Point Positions
        public double CTol => 7 * Tol;

        [RhinoNumber(13, MinValue = 0.0, MaxValue = 90.0, NameProperty = nameof(UVRotationName), PromptProperty = nameof(UVRotationPrompt))]
        public double UVRotation
        {
            get => Model.UVRotation;
            set
            {
                // Clamped to 0..90 degrees after the comparison, and converted to radians in the
                // surface settings.
                if (value != Model.UVRotation)
                {
                    value = RhinoMath.Clamp(value, 0.0, 90.0);
                    Model.UVRotation = value;
                    RaisePropertyChanged("UVRotation");
                }
            }
        }

        public string UVRotationName => LOC.STR("UVRotation");

        public string UVRotationPrompt => LOC.STR("Set the UV rotation angle [deg]");
        
        // Degree
        public double Degree
        {
            // Reads only DegreeU, even when DegreeV differs.
            get => Model.DegreeU;
            set
            {
                // Sets both degrees together. The value is clamped to 3..11 and then truncated, so
                // 3.7 becomes 3 and 12.5 becomes 11. Of the three notifications, only "Degree" is
                // a watched name, so this one clears the patch and schedules a rebuild.
                if (Model.DegreeU != value || Model.DegreeV != value)
                {
                    Model.DegreeU = Model.DegreeV = (int)RhinoMath.Clamp(value, 3, 11);
                    RaisePropertyChanged("Degree");
                    RaisePropertyChanged("DegreeU");
                    RaisePropertyChanged("DegreeV");
                }
            }
        }
        
        [RhinoInteger(20, NameProperty = nameof(DegreeUName), PromptProperty = nameof(DegreeUPrompt), MinValue = 3, MaxValue = 11)]
        public int DegreeU
        {
            get => Model.DegreeU;
            set
            {
                // DegreeU is not a watched name, so a change here alone neither clears the patch
                // nor schedules a rebuild.
                if (Model.DegreeU != value)
                {
                    if (value < 3) value = 3;
                    if (value > 11) value = 11;
                    Model.DegreeU = value;
                    RaisePropertyChanged("DegreeU");
                }
            }
        }

        public string DegreeUName => LOC.STR("DegreeU");

        public string DegreeUPrompt => LOC.STR("Set the degree in U-direction:");

        [RhinoInteger(21, NameProperty = nameof(DegreeVName), PromptProperty = nameof(DegreeVPrompt), MinValue = 3, MaxValue = 11)]
        public int DegreeV
        {
            get => Model.DegreeV;
            set
            {
                // Same as DegreeU: clamped to 3..11 and not a watched name.
                if (Model.DegreeV != value)
                {
                    if (value < 3) value = 3;
                    if (value > 11) value = 11;
                    Model.DegreeV = value;
                    RaisePropertyChanged("DegreeV");
                }
            }
        }

        public string DegreeVName => LOC.STR("DegreeV");

        public string DegreeVPrompt => LOC.STR("Set the degree in V-direction:");
        
        // Span Count
        [RhinoInteger(22, NameProperty = nameof(SpansUName), PromptProperty = nameof(SpansUPrompt), MinValue = 1)]
        public int SpansU
        {
            get => Model.SpansU;
            set
            {
                // Clamped to 1..30, although the prompt sets only a minimum of 1. Used as the
                // initial span count in U.
                if (Model.SpansU != value)
                {
                    if (value < 1) value = 1;
                    if (value > 30) value = 30;
                    Model.SpansU = value;
                    RaisePropertyChanged("SpansU");
                }
            }
        }

        public string SpansUName => LOC.STR("SpansU");
        public string SpansUPrompt => LOC.STR("Set the inital number of spans in U-direction");
        
        [RhinoInteger(23, NameProperty = nameof(SpansVName), PromptProperty = nameof(SpansVPrompt), MinValue = 1)]
        public int SpansV
        {
            get => Model.SpansV;
            set
            {
                // Same 1..30 clamp for V.
                if (Model.SpansV != value)
                {
                    if (value < 1) value = 1;
                    if (value > 30) value = 30;
                    Model.SpansV = value;
                    RaisePropertyChanged("SpansV");
                }
            }
        }

        public string SpansVName => LOC.STR("SpansV");

        public string SpansVPrompt => LOC.STR("Set the inital number of spans in V-direction");

        // Reinement
        [RhinoInteger(30, NameProperty = nameof(RefinementsName), PromptProperty = nameof(RefinementsPrompt), MinValue = 0, MaxValue = 10)]
        public int Refinements
        {
            get => Model.Refinements;
            set
            {
                // Clamped to 0..10. It only reaches the build when PerformRefinements is on;
                // otherwise MaxRefinements is 0.
                if(Model.Refinements != value)
                {
                    Model.Refinements = RhinoMath.Clamp(value, 0, 10);
                    RaisePropertyChanged("Refinements");
                }
            }
        }

        public bool PerformRefinements
        {
            get => Model.PerformRefinements;
            set
            {
                // A watched name, so toggling it clears the patch and rebuilds with or without
                // refinements.
                if (Model.PerformRefinements != value)
                {
                    Model.PerformRefinements = value;
                    RaisePropertyChanged("PerformRefinements");
                }
            }
        }

        public string RefinementsName => LOC.STR("MaxRefinements");

        public string RefinementsPrompt => LOC.STR("Set the maximum number of refinements");

        // Trim Ends
        [RhinoToggle(35, NameProperty = nameof(TrimEndsName))]
        public bool TrimEnds
        {
            get => Model.TrimEnds;
            set
            {
                // Read only by SetCurveSubdomains during curve analysis. Toggling it schedules a
                // rebuild but does not re-run that analysis.
                if(Model.TrimEnds != value)
                {
                    Model.TrimEnds = value;
                    RaisePropertyChanged("TrimEnds");
                }
            }
        }

        public string TrimEndsName => LOC.STR("TrimEnds");
        
        // Tangency Domain
        [RhinoEnum(40, typeof(RhinoVariationalDomain), NameProperty = nameof(DomainName), ChoicesProperty = nameof(DomainChoices), ChoicesNamesPropety = nameof(DomainChoiceNames))]
        public RhinoVariationalDomain Domain
        {
            get => Model.Domain;
            set
            {
                // Raises both names so the enum and string bindings stay in step. The Domain
                // notification is watched, so a change clears the patch.
                if (Model.Domain != value)
                {
                    Model.Domain = value;
                    RaisePropertyChanged(nameof(Domain));
                    RaisePropertyChanged(nameof(SelectedDomainString));
                }
            }
        }

        public string SelectedDomainString
        {
            // A domain without a display name (InitialU, until the picked curves choose one) selects nothing.
            get => _domainChoiceNames.TryGetValue(Domain, out var name) ? name : null;
            // Writes Model.Domain directly for the entry whose display name matches. An unknown
            // string leaves Domain as it was, but both notifications still go out.
            set
            {
                foreach (var kp in _domainChoiceNames)
                {
                    if (value == kp.Value)
                    {
                        // Bypass the normal property setter for Domain since it raises SelectedDomainString
                        Model.Domain = kp.Key;
                    }
                }
                RaisePropertyChanged(nameof(SelectedDomainString));
                RaisePropertyChanged(nameof(Domain));
            }
        }

        public string DomainName => LOC.STR("Domain");

        /// <summary>
        /// Raising DomainChoiceNames too keeps the name list in step with the new choices.
        /// </summary>
        public IList<object> DomainChoices
        {
            get => domainChoices;
            set
            {
                domainChoices = value;
                RaisePropertyChanged(nameof(DomainChoices));
                RaisePropertyChanged(nameof(DomainChoiceNames));
            }
        }

        /// <summary>
        /// Names are built in DomainChoices order, skipping entries that are not
        /// RhinoVariationalDomain or have no display name. A skipped entry shifts every later name
        /// down one position relative to DomainChoices.
        /// </summary>
        public IList<string> DomainChoiceNames
        {
            get
            {
                var choices = DomainChoices;
                var domainChoiceNames = new List<string>(choices.Count);
                for (var i = 0; i < choices.Count; i++)
                {
                    var o = choices[i];
                    if (o is RhinoVariationalDomain value)
                    {
                        if (_domainChoiceNames.TryGetValue(value, out var name))
                        {
                            domainChoiceNames.Add(name);
                        }
                    }
                }
                return domainChoiceNames;
            }
        }
        
        [RhinoToggle(50, NameProperty = nameof(PreviewName))]
        public bool Preview
        {
            get => _preview;
            set
            {
                // Views redraw only on an actual change. The notification is raised every time,
                // and since Preview is watched, turning it on with no patch schedules a rebuild.
                if (_preview != value)
                {
                    _preview = value;
                    Document?.Views.Redraw();
                }
                RaisePropertyChanged(nameof(Preview));
            }
        }

        public string PreviewName => LOC.STR("Preview");

        /// <summary>
        /// Not a watched name; it takes effect at the next build.
        /// </summary>
        internal bool MultiThreading
        {
            get => _multiThreading;
            set
            {
                _multiThreading = value;
                RaisePropertyChanged(nameof(MultiThreading));
            }
        }
        
        /// <summary>
        /// A watched name, so assigning it clears the patch and may schedule a rebuild.
        /// </summary>
        internal ObjRef InputSurface 
        { 
            get => Model.InputSurface;
            set 
            {
                Model.InputSurface = value;
                RaisePropertyChanged(nameof(InputSurface));
            }
        }

        /// <summary>
        /// Lets the user pick a starting surface
        /// <param name="mode">Default is interactive</param>
        /// </summary>
        public Result AddInputSurface(RunMode mode = RunMode.Interactive)
        {
            // UIVisible is restored only after the pick returns normally, while CanSelectSurf is
            // restored in finally. On success, Patch is cleared before the surface is stored, and
            // the Preview notification then schedules a rebuild if none is pending.
            try
            {
                CanSelectSurf = false;
                UIVisible = false;
                var result = RhinoGet.GetOneObject(LOC.STR("Select starting surface"),
                    false,
                    ObjectType.Surface, 
                    out var res);
                UIVisible = true;
                if (result != Result.Success)
                {
                    return result;
                }
                Patch = null;
                InputSurface = res;
                RaisePropertyChanged("Preview");
                return result;
            }
            finally
            {
                CanSelectSurf = true;
            }
        }

        /// <summary>
        /// Runs the FillSrfAddCommand
        /// This command needs to be run to complete the command
        /// </summary>
        public Result AddResult()
        {
            // The add command reads this view model from its static ViewModel for the length of
            // RunScript, and it is cleared afterwards. The MRU command list is switched off around
            // the script run and back on after it.
            FillSrfAddCommand.Instance.ViewModel = this;
            var id = Document.RuntimeSerialNumber;
            UnsafeNativeMethods.RHC_EnableMruCommandList(id, false);
            bool success = RhinoApp.RunScript(id, "_" + FillSrfAddCommand.Instance.EnglishName, null, false);
            UnsafeNativeMethods.RHC_EnableMruCommandList(id, true);
            FillSrfAddCommand.Instance.ViewModel = null;
            if (!success)
                return Result.Failure;

            return Result.Success;
        }

        /// <summary>
        /// Starts the selection commands
        /// </summary>
        /// <param name="mode">Sets a prefix for the FillSrfSelect command to ensure the scriptable code behind finds the command</param>
        /// <returns></returns>
        public Result AddConstraints(RunMode mode = RunMode.Interactive)
        {
            // changeDomain is false when editing an existing patch, so the analysis after
            // selection keeps the patch's domain. Selection and analysis both run inside a
            // SuspendCollectionChangedEventHandler scope for OnConstraintsCollectionChanged. The
            // finally block re-enables redraw, because a timer started earlier turns it off.
            CanSelect = false;
            UIVisible = false;
            var changeDomain = InputPatch == null;
            var result = false;
            try
            {
                using (new SuspendCollectionChangedEventHandler<ObjRefContinuity>(OnConstraintsCollectionChanged, Model.ConstraintObjectRefs, true))
                {
                    FillSrfSelectCommand.Instance.ViewModel = this;
                    FillSrfSelectCommand.Instance.Collection = Model.ConstraintObjectRefs;
                    var id = Document.RuntimeSerialNumber;
                    UnsafeNativeMethods.RHC_EnableMruCommandList(id, false);
                    // Scripted runs prefix "-", Rhino's convention for the command-line form of a
                    // command.
                    var prefix = mode == RunMode.Scripted ? "-" : string.Empty;
                    result = RhinoApp.RunScript(id, "_" + prefix + FillSrfSelectCommand.Instance.EnglishName, null, false);
                    UnsafeNativeMethods.RHC_EnableMruCommandList(id, true);
                    FillSrfSelectCommand.Instance.ViewModel = null;
                    AnalyzeSelectedBoundaryCurves(changeDomain);
                    UIVisible = true;
                }
            }
            finally
            {
                Document.Views.RedrawEnabled = true;
                CanSelect = true;
                RhinoApp.SetFocusToMainWindow();
            }

            if (!result)
                return Result.Failure;
            return Result.Success;
        }

        /// <summary>
        /// Maps a constraint's continuity to the geometry library's enum; any value outside the
        /// four cases throws. Boundary constraints exclude Internal, so the None case does not
        /// arise for them.
        /// </summary>
        private Continuity Get(FillSrfContinuity c)
        {
            switch (c)
            {
                case FillSrfContinuity.Internal: return Continuity.None;
                case FillSrfContinuity.G0: return Continuity.C0_continuous;
                case FillSrfContinuity.G1: return Continuity.G1_continuous;
                case FillSrfContinuity.G2: return Continuity.G2_continuous;
                default: throw new ArgumentOutOfRangeException(nameof(c));
            }
        }

        /// <summary>
        /// Collapses the C and G variants, and their locus forms, into G0, G1 or G2 by order. Any
        /// other value, such as none, maps to Internal.
        /// </summary>
        private FillSrfContinuity Get(Continuity c)
        {
            switch (c)
            {
                case Continuity.C0_continuous:
                case Continuity.C0_locus_continuous:
                    return FillSrfContinuity.G0;
                case Continuity.C1_continuous:
                case Continuity.G1_continuous:
                case Continuity.C1_locus_continuous:
                case Continuity.G1_locus_continuous:
                    return FillSrfContinuity.G1;
                case Continuity.C2_continuous:
                case Continuity.G2_continuous:
                case Continuity.C2_locus_continuous:
                case Continuity.G2_locus_continuous:
                    return FillSrfContinuity.G2;
                default:
                    return FillSrfContinuity.Internal;
            }
        }

        /// <summary>
        /// Static, so a build on any instance is visible to every instance. It is set for the
        /// length of CreateResult and disposed and nulled in its finally block.
        /// RaisePropertyChanged and Reset cancel it.
        /// </summary>
        internal static GetCancel CancelableTask { get; private set; }

        /// <summary>
        /// Returns Point3d.Unset for null or for any geometry that is not a Point.
        /// </summary>
        public static Point3d GetPointLocation(GeometryBase geometry)
        {
            var loc = Point3d.Unset;
            if(geometry is Point point)
            {
                loc = point.Location;
            }
            return loc;
        }

        /// <summary>
        /// Compares every pair of boundary curves i&lt;j. For each overlap, it tests whether each
        /// curve's whole domain lies inside its overlapped part. If both do (the same curve twice),
        /// the later one goes. If only the earlier does, the earlier goes; if only the later does,
        /// the later goes; partial overlaps keep both. Example: A on [0,10] overlaps B on A's [2,7]
        /// and all of B's [0,5], so B is removed. Removals wait until after the loops because the
        /// pairs come from a snapshot list.
        /// </summary>
        private void AnalyzeOverlaps()
        {
            var overlapCurves = BoundaryCurveConstraints.ToList();
            if (overlapCurves.Count() == 0) return;
          
            var numCurves = overlapCurves.Count;
            var overlappedCurveContinuities = new List<ObjRefContinuity>();
            for (var keepCurveIndex = 0; keepCurveIndex < numCurves; keepCurveIndex++)
            {
                var keepCurveCt = overlapCurves[keepCurveIndex];
                if(keepCurveCt.Type != ObjectType.Curve)
                    continue;
                var keepCurve = keepCurveCt.ObjRef.Curve();
                var keepInterval = keepCurve.Domain;
                for (var removeCurveIndex = keepCurveIndex + 1; removeCurveIndex < numCurves; removeCurveIndex++)
                {
                    var removeCurveCt = overlapCurves[removeCurveIndex];
                    if (removeCurveCt.Type != ObjectType.Curve)
                        continue;
                    var removeCurve = removeCurveCt.ObjRef.Curve();
                    var removeInterval = removeCurve.Domain;
                    var intersections = Intersection.CurveCurve(keepCurve, removeCurve, Tol, Tol);
                    for (var intersectionIndex = 0; intersectionIndex < intersections.Count; intersectionIndex++)
                    {
                        var intersection = intersections[intersectionIndex];
                        if(intersection.IsPoint) continue;
                        var overlapKeepInterval = intersection.OverlapA;
                        overlapKeepInterval.MakeIncreasing();
                        // Intersection endpoints can land just inside a domain end. Widening by
                        // ZeroTolerance on each side lets an overlap that covers the whole curve
                        // count as including its domain.
                        overlapKeepInterval.T0 -= RhinoMath.ZeroTolerance;
                        overlapKeepInterval.T1 += RhinoMath.ZeroTolerance;

                        var keeperInsideOther = overlapKeepInterval.IncludesInterval(keepInterval);
                        var overlapRemoveInterval = intersection.OverlapB;
                        overlapRemoveInterval.MakeIncreasing();
                        overlapRemoveInterval.T0 -= RhinoMath.ZeroTolerance;
                        overlapRemoveInterval.T1 += RhinoMath.ZeroTolerance;
                        var removerInsideKeeper = overlapRemoveInterval.IncludesInterval(removeInterval);
                        if (keeperInsideOther)
                        {
                            if (removerInsideKeeper)
                            {
                                overlappedCurveContinuities.Add(removeCurveCt); // Keep the outer one instead of the same
                            }
                            else
                            {
                                overlappedCurveContinuities.Add(keepCurveCt); 
                            }
                        }
                        else
                        {
                            if (removerInsideKeeper)
                            {
                                overlappedCurveContinuities.Add(removeCurveCt);
                            }
                        }
                    }
                }
            }
            // Remove overlapped curves
            foreach (var extra in overlappedCurveContinuities)
            {
                Model.ConstraintObjectRefs.Remove(extra);
            }
        }

        /// <summary>
        /// With TrimEnds on, records where each boundary curve crosses the others at single points.
        /// A curve with two or more crossings gets the span between its first and last crossing,
        /// kept in the curve's own direction. Example: domain [0,10] with crossings at 1.5 and 8
        /// becomes [1.5,8]. Each pass starts from the curve's full domain, so a curve with fewer
        /// than two crossings returns to its full domain. With TrimEnds off, existing domains stay
        /// untouched.
        /// </summary>
        private void SetCurveSubdomains()
        {
            if (!TrimEnds)
                return;
            var boundaryCurveContinuities = BoundaryCurveConstraints.ToList();
            var onSortablePlanarRing = true; 
            var curveIntersections = new List<List<double>>(boundaryCurveContinuities.Count);
            for (var i = 0; i < boundaryCurveContinuities.Count; i++)
            {
                curveIntersections.Add(new List<double>());
            }
            if (onSortablePlanarRing)
            {
                for (var keepCurveIndex = 0; keepCurveIndex < boundaryCurveContinuities.Count; keepCurveIndex++)
                {
                    var keepCurveCt = boundaryCurveContinuities[keepCurveIndex];
                    if(keepCurveCt.Type != ObjectType.Curve)
                        continue;
                    var keepCurve = keepCurveCt.ObjRef.Curve();
                    for (var removeCurveIndex = keepCurveIndex + 1; removeCurveIndex < boundaryCurveContinuities.Count; removeCurveIndex++)
                    {
                        var removeCurveCt = boundaryCurveContinuities[removeCurveIndex];
                        if (removeCurveCt.Type != ObjectType.Curve)
                            continue;
                        var removeCurve = removeCurveCt.ObjRef.Curve();
                        var intersections = Intersection.CurveCurve(keepCurve, removeCurve, Tol, Tol);
                        for (var intersectionIndex = 0; intersectionIndex < intersections.Count; intersectionIndex++)
                        {
                            var intersection = intersections[intersectionIndex];
                            if (intersection.IsPoint)
                            {
                                curveIntersections[keepCurveIndex].Add(intersection.ParameterA);
                                curveIntersections[removeCurveIndex].Add(intersection.ParameterB);
                            }
                        }
                    }
                }
            }
            else
            {
                for (var curveIndex = 0; curveIndex < boundaryCurveContinuities.Count; curveIndex++)
                {
                    var curveCt = boundaryCurveContinuities[curveIndex];
                    if(curveCt.Type != ObjectType.Curve)
                        continue;
                    var curve = curveCt.ObjRef.Curve();
                    curveIntersections[curveIndex].Add(curve.Domain.T0);
                    curveIntersections[curveIndex].Add(curve.Domain.T1);
                }
            }
            for (var curveIndex = 0; curveIndex < boundaryCurveContinuities.Count; curveIndex++)
            {
                var curveCt = boundaryCurveContinuities[curveIndex];
                if(curveCt.Type != ObjectType.Curve)
                    continue;

                var inputInterval = curveCt.ObjRef.Curve().Domain;
                var paramList = curveIntersections[curveIndex];
                if (paramList.Count > 1)
                {
                    paramList.Sort();
                    var inputIncreasing = inputInterval.IsIncreasing;
                    inputInterval.MakeIncreasing();
                    var sortedStartIt = paramList.First();
                    var sortedEndIt = paramList.Last();
                    // An end within ZeroTolerance of the full domain keeps the exact domain value
                    // rather than the intersection parameter.
                    if (Math.Abs(sortedStartIt - inputInterval.T0) > RhinoMath.ZeroTolerance)
                    {
                        inputInterval.T0 = sortedStartIt;
                    }
                    if (Math.Abs(sortedEndIt - inputInterval.T1) > RhinoMath.ZeroTolerance)
                    {
                        inputInterval.T1 = sortedEndIt;
                    }
                    if (!inputIncreasing)
                        inputInterval.Swap();
                }
                // A singleton interval (start equal to end) is never stored, so a curve is not
                // reduced to a point.
                if(!inputInterval.IsSingleton)
                    curveCt.Domain = inputInterval;
            }
        }

        /// <summary>
        /// Normalizes the picked curves with CreateVariationalCurveInput and stops if that fails,
        /// yields nothing, or domain changes are not allowed. Otherwise it checks whether all
        /// inputs are nearly flat, choosing Projected if so. It then offers Untrimmed only for a
        /// closed loop of four boundary curves.
        /// </summary>
        private void AnalyzeSelectedBoundaryCurves(bool domainChangeAllowed)
        {
            try
            {
                _analyzingCurves = true;
                AnalyzeOverlaps();
                SetCurveSubdomains();
                
                var boundaryRefCurves = BoundaryCurveConstraints.Select(o => o.ObjRef.Curve());
                var boundaryRefContinuities = BoundaryCurveConstraints.Select(o => Get(o.Continuity));
                var boundaryRefDomains = BoundaryCurveConstraints.Select(o => o.Domain);

                var interiorRefCurves = InternalCurveConstraints.Select(o => o.ObjRef.Curve());
                var interiorRefDomains = InternalCurveConstraints.Select(o => o.Domain);

                if (!Brep.CreateVariationalCurveInput(
                        boundaryRefCurves, boundaryRefDomains, boundaryRefContinuities, 
                        interiorRefCurves, interiorRefDomains, 
                        Tol, RhinoMath.ToRadians(ATol), // Angle tolerance in radians
                        out var curveInputsC, out var curveInputContinuities, out var curveInteriorInputC, out var error))
                {
                    return;
                }
                if (curveInputsC.Count == 0 && curveInteriorInputC.Count == 0)
                {
                    return;
                }
                if (!domainChangeAllowed)
                    return;

                var curveInputsTot = new List<Curve>(curveInputsC.Count + curveInteriorInputC.Count);
                curveInputsTot.AddRange(curveInputsC);
                curveInputsTot.AddRange(curveInteriorInputC);
                // Samples five points per curve at normalized parameters 0, 0.2, 0.4, 0.8 and 1.0,
                // for boundary and interior curves alike. The list grows past its initial capacity
                // when interior curves exist.
                var pointList = new Point3dList(curveInputsC.Count * 5);
                var paramList = new[] { 0.0, 0.2, 0.4, 0.8, 1.0 };
                foreach (var curve in curveInputsTot)
                {
                    foreach (var t in paramList)
                    {
                        var domain = curve.Domain;
                        var trueT = domain.ParameterAt(t);
                        pointList.Add(curve.PointAt(trueT));
                    }
                }
                // Point constraint locations join the sample, so a flatness test with points off
                // the curves' plane can fail.
                pointList.AddRange(PointConstraints.Select(c => c.ObjRef.Point().Location));
                if (pointList.Count > 0)
                {
                    // Accumulates the covariance of the samples about their centroid in the upper
                    // 3x3 of a zero Transform, then averages it. DecomposeSymmetric returns
                    // eigenvectors as columns and the matching eigenvalues.
                    var centroidTensor = Transform.ZeroTransformation;
                    var centroid = new Point3d(0, 0, 0);
                    foreach (var point in pointList)
                        centroid += point;
                    centroid /= pointList.Count;
                    foreach (var ptAt in pointList)
                    {
                        var relLoc = ptAt - centroid;
                        for (var i = 0; i < 3; i++)
                            for (var j = 0; j < 3; j++)
                                centroidTensor[i, j] += relLoc[i] * relLoc[j];
                    }
                    for (var i = 0; i < 3; i++)
                        for (var j = 0; j < 3; j++)
                            centroidTensor[i, j] /= pointList.Count;

                    if (centroidTensor.DecomposeSymmetric(out var centroidEigenVec, out var centroidEigenVal))
                    {
                        var eigVecList = new Vector3d[3];
                        for (var i = 0; i < 3; i++)
                            eigVecList[i] = new Vector3d(centroidEigenVec[0, i], centroidEigenVec[1, i], centroidEigenVec[2, i]);

                        // The two eigenvectors with the largest eigenvalues span the best-fit
                        // plane through the centroid. Only strictly positive eigenvalues are
                        // accepted, so with no spread a vector stays Unset.
                        var largestEigenVec = Vector3d.Unset;
                        var secondEigenVec = Vector3d.Unset;

                        var largestEigenVal = 0.0;
                        var largestEigenVecIndex = -1;
                        for (var i = 0; i < 3; i++)
                        {
                            var val = centroidEigenVal[i];
                            if (val > largestEigenVal)
                            {
                                largestEigenVecIndex = i;
                                largestEigenVal = val;
                                largestEigenVec = eigVecList[i];
                            }
                        }
                        largestEigenVal = 0.0;
                        for (var i = 0; i < 3; i++)
                        {
                            if (i == largestEigenVecIndex) continue;
                            var val = centroidEigenVal[i];
                            if (val > largestEigenVal)
                            {
                                largestEigenVal = val;
                                secondEigenVec = eigVecList[i];
                            }
                        }
                        // Curve boxes are taken in the plane's frame, and point constraints are
                        // remapped into plane space so they join that same box.
                        var plane = new Plane(centroid, largestEigenVec, secondEigenVec);
                        var allCurvesBBox = BoundingBox.Empty;
                        foreach (var curve in curveInputsTot)
                        {
                            allCurvesBBox.Union(curve.GetBoundingBox(plane));
                        }
                        foreach (var pointCt in PointConstraints)
                        {
                            var pointLoc = pointCt.ObjRef.Point().Location;
                            plane.RemapToPlaneSpace(pointLoc, out var locPlaneSpace);
                            allCurvesBBox.Union(locPlaneSpace);
                        }
                        var curveBBoxSpans = new[] { allCurvesBBox.Diagonal.X, allCurvesBBox.Diagonal.Y, allCurvesBBox.Diagonal.Z };
                        var curveBBoxMinSpan = curveBBoxSpans.Min();
                        var curveBBoxMaxSpan = curveBBoxSpans.Max();
                        // Nearly flat means the smallest box extent is under a tenth of the
                        // largest. Example: extents 100, 80 and 5 select Projected; 100, 80 and 30
                        // leave Domain unchanged. The four-curve check below can still override
                        // this choice.
                        if (curveBBoxMinSpan < 1E-1 * curveBBoxMaxSpan)
                        {
                            Domain = RhinoVariationalDomain.Projected;
                        }
                    }
                }
                // For four boundary curves that sort into one chain of four, the start of the
                // first meets the end of the last within Tol, taking reversal into account. That
                // closed loop, such as four lines forming a rectangle, adds Untrimmed to the
                // choices and selects it.
                if (curveInputsC.Count == 4)
                {
                    if (Curve.SortCurves(curveInputsC, Tol, out var curveConn))
                    {
                        if (curveConn.Count == 1)
                        {
                            var conn = curveConn[0];
                            if (conn.Count == 4)
                            {
                                var c0 = curveInputsC[conn[0].CurveId];
                                var c1 = curveInputsC[conn[3].CurveId];
                                var p0 = conn[0].Reversed ? c0.PointAtEnd : c0.PointAtStart;
                                var p1 = conn[3].Reversed ? c1.PointAtStart : c1.PointAtEnd;
                                if (p0.DistanceTo(p1) < Tol)
                                {
                                    DomainChoices = new object[]
                                    {
                                        RhinoVariationalDomain.Projected, RhinoVariationalDomain.Molded, RhinoVariationalDomain.Untrimmed
                                    };
                                    Domain = RhinoVariationalDomain.Untrimmed;
                                    return;
                                }
                            }
                        }
                    }
                }
                // Any other input offers only Projected and Molded. An Untrimmed domain left from
                // an earlier analysis becomes Molded; any other domain is kept.
                DomainChoices = new object[] {RhinoVariationalDomain.Projected, RhinoVariationalDomain.Molded};
                
                if (Domain == RhinoVariationalDomain.Untrimmed)
                {
                    Domain = RhinoVariationalDomain.Molded;
                    return;
                }
            }
            finally
            {
                _analyzingCurves = false;
            }
        }

        /// <summary>
        /// Returns null with no constraints, during analysis, or while a CancelableTask exists
        /// whose token is not cancelled, meaning a build is still running. Otherwise it normalizes
        /// the curves, gathers point constraints and settings, and runs CreateVariationalPatch on a
        /// worker task. The UI thread waits through GetCancel so the user can cancel. UIEnabled is
        /// off for the build, and the finally block restores it and releases the task even on early
        /// return.
        /// </summary>
        internal Brep CreateResult()
        {
            if (Model.ConstraintObjectRefs.Count == 0)
            {
                return null;
            }
            if (_analyzingCurves)
            {
                return null;
            }
            // Property pattern: true when CancelableTask is non-null and its token has not been
            // cancelled.
            if (CancelableTask is { Token: { IsCancellationRequested: false } })
            {
                return null;
            }
            try
            {
                UIVisible = true;
                UIEnabled = false;

                Brep fillBrep = null;

                var curveInputs = BoundaryCurveConstraints.Select(o => o.ObjRef.Curve());
                var curveInputContinuities = BoundaryCurveConstraints.Select(o => Get(o.Continuity));
                var curveInputDomains = BoundaryCurveConstraints.Select(o => o.Domain);

                var curveInteriorInputs = InternalCurveConstraints.Select(o => o.ObjRef.Curve());
                var curveInteriorInputDomains = InternalCurveConstraints.Select(o => o.Domain);

                if (!Brep.CreateVariationalCurveInput(
                        curveInputs, curveInputDomains, curveInputContinuities,
                        curveInteriorInputs, curveInteriorInputDomains, 
                        Tol, RhinoMath.ToRadians(ATol), // Angle tolerance in radians. 
                        out var curveInputsC, out var continuitiesC, out var curveInteriorInputsC, out var error))
                {
                    // A failed curve normalization is reported through Error and no build starts.
                    // The finally block still runs, though no task exists yet.
                    Error = error;
                    return null;
                }
                var constraints = new List<Brep.CurveConstraint>();
                var internalConstraints = new List<Brep.CurveConstraint>();
                var pointConstraints = new List<Brep.PointConstraint>();
                var normalConstraints = new List<Brep.NormalConstraint>();
                for (var i = 0; i < curveInputsC.Count; i++)
                {
                    var c = curveInputsC[i];
                    var continuity = continuitiesC[i];
                    constraints.Add(new Brep.CurveConstraint(c, continuity));
                }
                foreach (var curve in curveInteriorInputsC)
                {
                    internalConstraints.Add(new Brep.CurveConstraint(curve));
                }
                
                // Entries whose ObjRef is null or does not resolve to a point are skipped. The
                // normal-constraint list stays empty.
                foreach (var pointCt in PointConstraints)
                {
                    var point = pointCt.ObjRef?.Point();
                    if (point == null)
                        continue;
                    pointConstraints.Add(new Brep.PointConstraint(point.Location));
                }

                // Angles go in as radians, refinements drop to 0 when PerformRefinements is off,
                // and any input surface is passed as its NURBS form.
                var surfaceSettings = new Brep.SurfaceSettings
                {
                    Bending = Model.Bending(),
                    Stretching = Model.Stretching(),
                    RocBending = Model.RocBending(),
                    DegreeU = DegreeU,
                    DegreeV = DegreeV,
                    SpanCountU = SpansU,
                    SpanCountV = SpansV,
                    Domain = Domain,
                    UVRotation = RhinoMath.ToRadians(UVRotation),
                    MaxRefinements = PerformRefinements ? Refinements : 0,
                    InitialSurface = InputSurface?.Surface()?.ToNurbsSurface(),
                };

                // Messages and flags are cleared before the build, so a cancelled or failed build
                // leaves no stale results.
                Error = Warning = string.Empty;
                G2 = G1 = G0 = G0Internal = null;
                string _warning = null, _error = null;
                CancelableTask = new GetCancel
                {
                    ProgressReporting = Mode == RunMode.Interactive
                };
                if (Mode == RunMode.Interactive)
                {
                    CancelableTask.SetCommandPrompt(LOC.STR("Generating surface..."));
                }
                CancelableTask.ProgressReporting = true;
                CancelableTask.ProgressMessage = LOC.STR("Generating surface...");
                var g0Internal = false;
                var g0 = false;
                var g1 = false;
                var g2 = false;
                // The curve tolerance passed here is CTol, 7 × Tol: Tol 0.01 gives 0.07. The out
                // values land in locals that the lambda captures, and they are read only after
                // Wait returns.
                var createTask = Task.Run(() => Brep.CreateVariationalPatch(
                    constraints, internalConstraints, pointConstraints, normalConstraints,
                    surfaceSettings, Tol, RhinoMath.ToRadians(ATol), CTol, ITol,
                    MultiThreading,
                    CancelableTask.Token, CancelableTask.Progress, 
                    out g0Internal, out g0, out g1, out g2, 
                    out _warning, out _error), CancelableTask.Token);
                var rc = CancelableTask.Wait(createTask, Document);
                
                Warning = _warning;
                Error = _error;

                // rc is checked first, so createTask.Result is not read after a cancelled wait.
                if (rc != Result.Cancel && createTask.Result != null)
                {
                    fillBrep = createTask.Result;
                    if (internalConstraints.Count() > 0)
                    {
                        G0Internal = g0Internal;
                    }
                    // Each flag is published only if some constraint reaches that continuity,
                    // using the FillSrfContinuity enum order. The others stay null.
                    if (AllConstraints.Any(c => c.Continuity >= FillSrfContinuity.G0))
                    {
                        G0 = g0;
                    }
                    if (AllConstraints.Any(c => c.Continuity >= FillSrfContinuity.G1))
                    {
                        G1 = g1;
                    }
                    if (AllConstraints.Any(c => c.Continuity >= FillSrfContinuity.G2))
                    {
                        G2 = g2;
                    }
                    RaisePropertyChanged("G0Internal");
                    RaisePropertyChanged("G0");
                    RaisePropertyChanged("G1");
                    RaisePropertyChanged("G2");
                }
                return fillBrep;
            }
            finally
            {
                // Clearing CancelableTask here lets the next CreateResult pass its running-build
                // check.
                UIEnabled = true;
                CancelableTask?.Dispose();
                CancelableTask = null;
                RaisePropertyChanged(nameof(VisualAnalysisMode));
            }
        }

        /// <summary>
        /// Constraints are cleared before the input surface, so the InputSurface notification finds
        /// no constraints and schedules no rebuild. Both clears pass false, so no Preview
        /// notification is raised.
        /// </summary>
        internal void Reset()
        {
            CancelableTask?.Cancel();
            G2 = G1 = G0 = G0Internal = null;
            if (InputPatch != null)
            {
                Document.Objects.Show(InputPatch, true);
            }
            InputPatch = null;
            ClearConstraints(false);
            ClearInputSurface(false);
        }

        /// <summary>
        /// Counts every constraint, curves and points alike.
        /// </summary>
        internal int GetObjectCount()
        {
            return AllConstraints.Count();
        }

        /// <summary>
        /// Disposes the ObjRef before dropping it, clears Patch, and redraws so the old preview
        /// disappears.
        /// </summary>
        internal void ClearInputSurface(bool raisePropertyChanged = true)
        {
            InputSurface?.Dispose();
            InputSurface = null;
            Patch = null;
            if (raisePropertyChanged)
                RaisePropertyChanged(nameof(Preview));
            Document.Views.Redraw();

        }

        /// <summary>
        /// Clearing fires a collection change, which clears Patch and, with no constraints left,
        /// schedules nothing.
        /// </summary>
        internal void ClearConstraints(bool raisePropertyChanged = true)
        {
            Model.ConstraintObjectRefs.Clear();
            Patch = null;
            if (raisePropertyChanged)
                RaisePropertyChanged(nameof(Preview));
            Document.Views.Redraw();
        }

        /// <summary>
        /// Drops the current patch before selection, so the old preview is not shown while picking.
        /// </summary>
        internal bool SelectCurves()
        {
            Patch = null;
            return AddConstraints() == Result.Success;
        }

        /// <summary>
        /// Succeeds only when a surface was picked.
        /// </summary>
        internal bool SelectInputSurface()
        {
            return AddInputSurface() == Result.Success;
        }

        /// <summary>
        /// The same ordered set under several views; each filtered view re-evaluates on every
        /// enumeration.
        /// </summary>
        internal TrulyObservableOrderedSet<ObjRefContinuity> Constraints => Model.ConstraintObjectRefs;

        internal IEnumerable<ObjRefContinuity> AllConstraints => Model.ConstraintObjectRefs;
        
        internal IEnumerable<ObjRefContinuity> CurveConstraints => Model.ConstraintObjectRefs.Where(c => c.Type == ObjectType.Curve);
        
        internal IEnumerable<ObjRefContinuity> PointConstraints => Model.ConstraintObjectRefs.Where(c => c.Type == ObjectType.Point);
        
        /// <summary>
        /// Every constraint marked Internal, curves and points alike.
        /// </summary>
        internal IEnumerable<ObjRefContinuity> InternalConstraints => Model.ConstraintObjectRefs.Where(c => c.Continuity == FillSrfContinuity.Internal);
        
        /// <summary>
        /// Intersect keeps the first sequence's order and removes duplicates.
        /// </summary>
        internal IEnumerable<ObjRefContinuity> InternalCurveConstraints => InternalConstraints.Intersect(CurveConstraints);
        
        /// <summary>
        /// Filters only by continuity, so point constraints can appear here. The loops above skip
        /// non-curve entries by Type.
        /// </summary>
        internal IEnumerable<ObjRefContinuity> BoundaryCurveConstraints => Model.ConstraintObjectRefs.Where(c => c.Continuity != FillSrfContinuity.Internal);

        /// <summary>
        /// Counts points as well as curves, so a single point is enough to schedule a build.
        /// </summary>
        public bool HasConstraints => Constraints.Count > 0;

        /// <summary>
        /// Stores the object id as integers in slot 0 of the history record, then lets the model
        /// add its own data.
        /// </summary>
        internal bool RecordHistoryRecord(Guid forObject, HistoryRecord hr)
        {
            var source = FillSrfCommand.ToIntArray(forObject);
            hr.SetInts(0, source);
            return Model.RecordHistory(hr);
        }

        /// <summary>
        /// Re-runs the analysis without domain changes, so the stored Domain is kept, and then
        /// rebuilds. The replay succeeds only if the new brep is valid and replaces the first
        /// result. The user data swap is deferred to the next Idle event using a duplicate of the
        /// model.
        /// </summary>
        internal bool ReplayHistoryRecord(RhinoObject obj, ReplayHistoryData hr)
        {
            AnalyzeSelectedBoundaryCurves(false);
            var result = CreateResult();
            if (result != null && result.IsValid)
            {
                if (hr?.Results?[0] == null)
                    return false;
                if (hr.Results[0].UpdateToBrep(result, null))
                {
                    _objId = obj.Id;
                    _model2 = Model.Duplicate();
                    RhinoApp.Idle += SwapUserData;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Unsubscribes first, so it runs once per replay. It finds the object in the active
        /// document, replaces any FillSrfModel user data with the duplicate, and commits. Both
        /// fields are reset whether or not the object was found.
        /// </summary>
        private void SwapUserData(object sender, EventArgs args)
        {
            RhinoApp.Idle -= SwapUserData;
            if (_model2 != null)
            {
                var obj = RhinoDoc.ActiveDoc.Objects.Find(_objId);
                if (obj != null)
                {
                    var d = obj.Attributes.UserData.FirstOrDefault(o => o is FillSrfModel);
                    if (d != null)
                        obj.Attributes.UserData.Remove(d);
                    obj.Attributes.UserData.Add(_model2);
                    obj.CommitChanges();
                }
            }
            _model2 = null;
            _objId = Guid.Empty;
        }
    }
}
