/*
 * Binds the variational patch settings in a PatchModel to command-line options and a UI, keeps the
 * chosen constraint objects in step with document edits, and builds a preview surface in the
 * background. Property setters write into the model and call RaisePropertyChanged, which decides
 * whether the current Patch is stale. It then either schedules a 50 ms one-shot timer or cancels a
 * running computation and asks the timer loop to go round again. The timer callback moves to the
 * UI thread and calls CreateResult, which turns curve, point, point-cloud and mesh constraints
 * into Brep constraint lists and runs Brep.CreateVariationalPatch on a task behind a static
 * GetCancel. AnalyzeSelectedBoundaryCurves refreshes corner warnings and the offered Domain
 * choices. Document, undo/redo and Escape events are hooked only in interactive mode, and Reset,
 * which Dispose calls, unhooks them.
 */
using System.Runtime.CompilerServices;
using System.Windows.Input;

using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Eto.Forms;
using Rhino.Commands;
using System.Collections.Specialized;

using Rhino.UI;
using Eto;
using Rhino.Runtime.Notifications;
using Commands.Commands.Patch;
using System.Linq;
using Rhino.UI.Forms;
using Rhino.Display;
using Rhino.DocObjects.Custom;
using System.Threading;
using Rhino.Input;
using System.Threading.Tasks;
using System.Collections.Generic;
using System;
using System.Collections;
using Rhino.Collections;
using static Rhino.UI.Localization;

namespace Commands.Commands.Patch
{
  /// <summary>
  /// Each instance adds itself to the static _activeViewModels list in the constructor and leaves
  /// it in Reset, so history replay can tell which patch objects are being edited.
  /// </summary>
  internal class PatchViewModel : ViewModel, IDisposable
  {
    /// <summary>
    /// Runtime serial number of the hidden patch, captured when an undo or redo begins; it is null
    /// outside that window, so an end event without a matching begin is ignored.
    /// </summary>
    private uint? _hiddenPatchSerialNumber;
    /// <summary>
    /// One-shot timer that debounces preview rebuilds; it is non-null only between
    /// StartTimerForCreateResult and the UI-thread callback, and while it is set, further property
    /// changes do not schedule another.
    /// </summary>
    private Timer _timer;

    /// <summary>
    /// Delay before a scheduled rebuild, also used as the pause SelectInputSurface takes after a
    /// pick.
    /// </summary>
    const int _timeSpanMilliseconds = 50;

    /// <summary>
    /// Set when a listed setting changes while CancelableTask exists; the timer loop then rebuilds
    /// once more after the cancelled run returns.
    /// </summary>
    private bool _restartRequested;
    /// <summary>
    /// Last input surface removed by a document delete, kept so an add or undelete with the same id
    /// can restore it.
    /// </summary>
    private ObjRef _deletedInputSurface;
    private bool _inProgress;
    private RelayCommand _selectInputSurfaceCommand;
    private RelayCommand _clearInputSurfaceCommand;
    /// <summary>
    /// Held only in this view model and never written into the model.
    /// </summary>
    private bool _deleteInput;

    /// <summary>
    /// Result continuity flags copied from the last VariationalPatchResult; null means there is no
    /// current result, and assigning Patch = null resets all four.
    /// </summary>
    public bool? G0
    {
      get { return Model.G0; }
      set { Model.G0 = value; RaisePropertyChanged(nameof(G0)); }
    }
    public bool? G1
    {
      get { return Model.G1; }
      set { Model.G1 = value; RaisePropertyChanged(nameof(G1)); }
    }

    public bool? G2
    {
      get { return Model.G2; }
      set { Model.G2 = value; RaisePropertyChanged(nameof(G2)); }
    }

    public bool? G0Internal
    {
      get { return Model.G0int; }
      set { Model.G0int = value; RaisePropertyChanged(nameof(G0Internal)); }
    }

    private bool _uiEnabled { get; set; } = true;
    private bool _uiVisible { get; set; } = true;
    private bool _preview { get; set; } = true;

    /// <summary>
    /// Static, so the continuity chosen for new constraints is shared by every instance.
    /// </summary>
    private static PatchContinuity _nextContinuity { get; set; } = PatchContinuity.G1;

    /// <summary>
    /// Setting it raises no change notification.
    /// </summary>
    public static PatchContinuity NextContinuity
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

    /// <summary>
    /// Stores c as the continuity for future constraints and applies it to every existing
    /// constraint whose component index type equals type, with collection notifications suspended
    /// around the loop.
    /// </summary>
    public void SetConstraintsContinuity(ComponentIndexType type, PatchContinuity c)
    {
      NextContinuity = c;
      using (new SuspendCollectionChangedNotifications<ObjRefContinuity>(Constraints, true))
      {
        foreach (var o in Constraints)
          if (o.ObjRef.GeometryComponentIndex.ComponentIndexType == type)
            o.Continuity = c;
      }
    }
    /// <summary>
    /// Initialised to empty handlers, so raising never finds a null delegate even with no
    /// subscribers.
    /// </summary>
    public event EventHandler FinishEvent = (a,b) => { };
    public event EventHandler CancelEvent = (a, b) => { };

    internal RhinoDoc Document { get; }

    /// <summary>
    /// Constraints removed because their objects were deleted; OnAddRhinoObject moves them back
    /// when an object with the same id returns.
    /// </summary>
    private HashSet<ObjRefContinuity> _deletedConstraints = new HashSet<ObjRefContinuity>();

    /// <summary>
    /// Property names whose change can make the preview stale. RaisePropertyChanged stops after the
    /// base notification for any other name, so a new patch setting must be listed here to trigger
    /// a rebuild.
    /// </summary>
    private string[] _props = (new List<string> { "Refinements", "Stiffness", "UVRotation",
            "Domain", "Degree", "DegreeU", "DegreeV", "SpansU", "SpansV",
            "Tol", "ATol", "CTol", "FlatRadius", "ITol", "Preview", "PerformRefinements", "InputSurface", "PreserveEdges" }).ToArray();

    /// <summary>Purpose of this class is to: 
    /// - Define commandline parameters
    /// - Monitor changes to commandline parameters
    /// - Monitor document events (deletion of input objects)
    /// - Detect when is safe to turn off events
    /// - Interface with geometry in the document
    /// - Interface with patch command to notify of changes to inputs
    /// 
    /// </summary>
    public PatchViewModel(PatchModel model, RhinoDoc doc, RunMode mode, ObjRef inputPatch = null, ObjRef restorePatchOnCancel = null)
    {
      Document = doc;
      Model = model;
      Mode = mode;
      InputPatch = inputPatch;
      RestorePatchOnCancel = restorePatchOnCancel;
      // Editing an existing patch: the first analysis runs with domain switching disallowed, so it
      // only changes Domain when the stored one is not among the offered choices, and the existing
      // brep becomes the current Patch.
      if (inputPatch != null)
      {
        _domainChangeAllowed = false;
        AnalyzeSelectedBoundaryCurves();
        _patch = inputPatch.Brep();
        _preview = true;
      }

      // Document and command events are hooked only in interactive mode; Reset unhooks them in
      // every mode, and in C# removing a handler that was never added has no effect.
      if (mode == RunMode.Interactive)
      {
        RhinoDoc.DeleteRhinoObject += OnDeleteRhinoObject;
        RhinoDoc.AddRhinoObject += OnAddRhinoObject;
        RhinoDoc.UndeleteRhinoObject += OnAddRhinoObject;
        RhinoApp.EscapeKeyPressed += OnEscPressed;
        Rhino.Commands.Command.UndoRedo += OnUndoRedo;
        Model.ConstraintObjectRefs.CollectionChanged += OnConstraintsCollectionChanged;
      }

      GECBridge = new PatchGECDataProvider(this);
      _activeViewModels.Add(this);
    }

    /// <summary>
    /// Cleared at the end of the first AddConstraints call.
    /// </summary>
    public bool InitialSelection { get; set; } = true;
    /// <summary>
    /// False while a starting surface is picked, which makes SpansU and SpansV read as null without
    /// changing the model's span counts.
    /// </summary>
    private bool _spansUHasValue = true;
    private bool _spansVHasValue = true;

    /// <summary>
    /// Localised display name for each domain; DomainChoiceNames looks names up here and
    /// SelectedDomainString maps them in both directions.
    /// </summary>
    private IDictionary<RhinoVariationalDomain, string> _domainChoiceNames = new Dictionary<RhinoVariationalDomain, string>
    {
      { RhinoVariationalDomain.Projected, LocalizeString("Projected", 2934)},
      { RhinoVariationalDomain.Molded, LocalizeString("Molded", 2935)},
      { RhinoVariationalDomain.Untrimmed, LocalizeString("Untrimmed", 2936)},
      { RhinoVariationalDomain.MultiBlend, LocalizeString("MultiBlend", 2901)}
    };

    /// <summary>
    /// Starts as every enum value; AnalyzeSelectedBoundaryCurves narrows it to the domains valid
    /// for the current curves.
    /// </summary>
    private IEnumerable<object> domainChoices = new List<object>(Enum.GetValues(typeof(RhinoVariationalDomain)).Cast<object>());
    private bool _multiThreading = true;
    /// <summary>
    /// Corner warning dots. CheckCornerContinuities and AnalyzeSelectedBoundaryCurves replace them
    /// in place by clearing and refilling, and SupportsMatchedParameterization reads them.
    /// </summary>
    internal readonly List<TextDot> G0Warnings = new List<TextDot>();
    internal readonly List<TextDot> G1Warnings = new List<TextDot>();
    internal readonly List<TextDot> G2Warnings = new List<TextDot>();

    /// <summary>
    /// True only until the first AnalyzeSelectedBoundaryCurves call ends, because its finally block
    /// clears it.
    /// </summary>
    private bool _domainChangeAllowed = true;
    /// <summary>
    /// Object id and model copy handed from ReplayHistoryRecord to SwapUserData on the next idle.
    /// </summary>
    private Guid _objId = Guid.Empty;

    /// <summary>
    /// Stays at -1 until the first progress report; InProgress turning off sets it to 0.
    /// </summary>
    private int _progressValue = -1;

    /// <summary>
    /// The patch object hidden during editing: the edited input patch if there is one, otherwise
    /// the one to restore on cancel.
    /// </summary>
    private ObjRef HiddenPatch => InputPatch ?? RestorePatchOnCancel;

    /// <summary>
    /// Reacts only to undo or redo in this document while a patch is hidden.
    /// </summary>
    private void OnUndoRedo(object sender, UndoRedoEventArgs args)
    {
      if (args.DocumentSerialNumber != Document.RuntimeSerialNumber)
        return;

      var hiddenPatch = HiddenPatch;
      if (hiddenPatch == null)
        return;

      // Before the undo or redo runs, the object's serial number is recorded (0 when it cannot be
      // found) and it is passed to ShowHideInputPatch with false.
      if (args.IsBeginUndo || args.IsBeginRedo)
      {
        _hiddenPatchSerialNumber = Document.Objects.Find(hiddenPatch.ObjectId)?.RuntimeSerialNumber ?? 0u;
        PatchCommand.ShowHideInputPatch(Document, hiddenPatch, false);
        return;
      }

      // Afterwards, an object that still exists, is not deleted and keeps the recorded serial
      // number is treated as untouched and passed back with true. Any other outcome cancels
      // editing, deferred to the next idle so the cancel does not run inside the undo/redo
      // notification.
      if ((args.IsEndUndo || args.IsEndRedo) && _hiddenPatchSerialNumber.HasValue)
      {
        var obj = Document.Objects.Find(hiddenPatch.ObjectId);
        bool unchanged = obj != null && !obj.IsDeleted && obj.RuntimeSerialNumber == _hiddenPatchSerialNumber.Value;
        _hiddenPatchSerialNumber = null;
        if (unchanged)
        {
          PatchCommand.ShowHideInputPatch(Document, new ObjRef(obj), true);
          return;
        }
        RhinoApp.Idle += CancelAfterUndoRedo;
      }
    }

    /// <summary>
    /// Unhooks itself first so it runs once. Clearing InputPatch and RestorePatchOnCancel keeps
    /// Reset from passing the changed object to ShowHideInputPatch.
    /// </summary>
    private void CancelAfterUndoRedo(object sender, EventArgs args)
    {
      RhinoApp.Idle -= CancelAfterUndoRedo;
      InputPatch = null;
      RestorePatchOnCancel = null;
      RhinoApp.WriteLine(LocalizeString("Patch editing was canceled because Undo or Redo changed the patch being edited.", 1788));
      RaiseCancelEvent();
    }

    public bool RecordHistory { get; set; }

    /// <summary>
    /// With no command running, Escape cancels the whole edit and stops listening for Escape;
    /// during a command it only cancels the running patch computation, if there is one.
    /// </summary>
    private void OnEscPressed(object sender, EventArgs args)
    {
      if (!Rhino.Commands.Command.InCommand())
      {
        RhinoApp.EscapeKeyPressed -= OnEscPressed;
        RaiseCancelEvent();
        return;
      }
      CancelableTask?.Cancel();
    }

    public void RaiseCancelEvent()
    {
      CancelEvent?.Invoke(this, new EventArgs());
    }

    public void RaiseFinishEvent()
    {
      FinishEvent?.Invoke(this, new EventArgs());
    }

    /// <summary>
    /// Disposing is exactly Reset; there is no separate disposed state.
    /// </summary>
    public void Dispose()
    {
      Reset();
    }

    /// <summary>
    /// Does nothing while curves are being analysed or a timer is already pending, so a burst of
    /// changes collapses into one rebuild 50 ms after the first.
    /// </summary>
    private void StartTimerForCreateResult()
    {
      if (_analyzingCurves)
        return;
      if (_timer == null)
        _timer = new Timer(CreateResultOnTimerElapsed, null, _timeSpanMilliseconds, Timeout.Infinite);
    }

    /// <summary>
    /// Runs on a thread-pool thread, so all work is marshalled to the UI thread. The loop rebuilds
    /// again while changes arriving during CreateResult set _restartRequested, and it stops once
    /// constraints or preview are gone.
    /// </summary>
    private void CreateResultOnTimerElapsed(object state)
    {
      RhinoApp.InvokeOnUiThread(new Action(() =>
      {
        _timer = null;
        do
        {
          _restartRequested = false;
          if (!HasConstraints || !Preview)
            break;
          CheckCornerContinuities();
          Patch = CreateResult();
          RaisePropertyChanged(nameof(HasConstraints));
          Document?.Views.Redraw();
        } while (_restartRequested);
      }));
    }

    /// <summary>
    /// Handles both add and undelete. A returning input surface gets a fresh ObjRef with its saved
    /// component index. Deleted constraints with the matching id are re-added through
    /// DuplicateRefresh, which fires the collection's change handler, and are then dropped from the
    /// deleted set.
    /// </summary>
    private void OnAddRhinoObject(object sender, RhinoObjectEventArgs e)
    {
      if (_deletedInputSurface != null && _deletedInputSurface.ObjectId == e.ObjectId)
        InputSurface = new ObjRef(e.TheObject.Document, _deletedInputSurface.ObjectId, _deletedInputSurface.GeometryComponentIndex);

      Model.ConstraintObjectRefs.AddRange(_deletedConstraints
        .Where(o => o.ObjRef.ObjectId == e.ObjectId)
        .Select(o => o.DuplicateRefresh(Document)));
      _deletedConstraints.RemoveWhere(o => o.ObjRef.ObjectId == e.ObjectId);
    }

    /// <summary>
    /// Matching constraints are gathered into a list first and removed afterwards, so the
    /// collection is not modified while the Where query is still enumerating it.
    /// </summary>
    private void OnDeleteRhinoObject(object sender, RhinoObjectEventArgs e)
    {
      var removed = new List<ObjRefContinuity>();
      foreach (var o in Model.ConstraintObjectRefs.Where(c => c.ObjRef.ObjectId == e.ObjectId))
      {
        _deletedConstraints.Add(o);
        removed.Add(o);
      }
      Model.ConstraintObjectRefs.RemoveRange(removed);

      // The input surface is remembered before clearing so a later undelete can restore it.
      if (InputSurface != null && InputSurface.ObjectId == e.ObjectId)
      {
        _deletedInputSurface = InputSurface;
        InputSurface = null;
      }
    }

    /// <summary>
    /// Rebuilds the corner warning lists from the boundary and internal curve constraints. If the
    /// constraints cannot be built or the check returns false, the previous warnings stay. The
    /// angle comes from the document's model angle tolerance, and FlatRadius enters as a curvature:
    /// a radius of 500 gives 0.002.
    /// </summary>
    private void CheckCornerContinuities()
    {
      if (!HasConstraints)
        return;

      var curves = BoundaryCurveConstraints.Select(o => o.ObjRef.Curve());
      var continuities = BoundaryCurveConstraints.Select(o => Get(o.Continuity));
      var internalCurves = InternalCurveConstraints.Select(o => o.ObjRef.Curve());

      if (!Brep.CreateVariationalCurveConstraints(curves, continuities, internalCurves, Tol,
        Document.ModelAngleToleranceRadians, out var constraints, out var internalConstraints, out var error))
        return;

      if (Brep.CheckVariationalCurveConstraints(constraints, Tol, Document.ModelAngleToleranceRadians, CTol, 1.0 / FlatRadius,
        Domain == RhinoVariationalDomain.Untrimmed,
        out IList<TextDot> g0Warnings, out IList<TextDot> g1Warnings, out IList<TextDot> g2Warnings))
      {
        G0Warnings.Clear();
        G0Warnings.AddRange(g0Warnings);
        G1Warnings.Clear();
        G1Warnings.AddRange(g1Warnings);
        G2Warnings.Clear();
        G2Warnings.AddRange(g2Warnings);
      }
    }

    /// <summary>
    /// While an instance is stored as Suspender, RaisePropertyChanged raises nothing and schedules
    /// nothing; Dispose clears the field again.
    /// </summary>
    private class SuspendNotifications : IDisposable
    {
      public SuspendNotifications(PatchViewModel vm)
      {
        Vm = vm;
        Vm.Suspender = this;
      }
      public PatchViewModel Vm { get; }
      public void Dispose() { Vm.Suspender = null; }
    }

    /// <summary>
    /// Turns a 0..1 fraction into a whole percentage on the UI thread; 0.375 becomes 37 because the
    /// cast truncates.
    /// </summary>
    private class PatchProgress : IProgress<double>
    {
      public PatchProgress(PatchViewModel vm)
      {
        Vm = vm;
      }
      public PatchViewModel Vm { get; }
      public void Report(double value)
      {
        RhinoApp.InvokeOnUiThread(new Action(() => Vm.ProgressValue = (int)(100.0 * value)));
      }
    }

    private SuspendNotifications Suspender { get; set; }
    /// <summary>
    /// Every call first drops the cached SupportsMatchedParameterization answer, even while
    /// notifications are suppressed.
    /// </summary>
    protected override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
    {
      _supportsMatchedParameterization = null;
      if (Suspender != null)
        return;
      base.RaisePropertyChanged(propertyName);
      if (!_props.Contains(propertyName))
        return;

      // A new positional tolerance can change which boundary curves meet, so the curves are
      // re-analysed before the rebuild decision.
      if (propertyName.Equals(nameof(Tol)))
      {
        AnalyzeSelectedBoundaryCurves();
      }

      // Angle, curvature and flat-radius tolerances only matter when some constraint is G1/G2 or
      // G2; otherwise the change returns here and the existing patch is kept.
      if (propertyName.Equals(nameof(ATol)))
      {
        if (!Constraints.Any(c => c.Continuity == PatchContinuity.G1 || c.Continuity == PatchContinuity.G2))
          return;
      }

      if (propertyName.Equals(nameof(CTol)))
      {
        if (!Constraints.Any(c => c.Continuity == PatchContinuity.G2))
          return;
      }

      if (propertyName.Equals(nameof(FlatRadius)))
      {
        if (!Constraints.Any(c => c.Continuity == PatchContinuity.G2))
          return;
      }

      // Any other listed property makes the current patch stale; only Preview keeps it.
      if (propertyName != nameof(Preview))
        Patch = null;

      // A running computation is cancelled and the timer loop is told to go round again. A pending
      // timer will read the new values when it fires. Otherwise a rebuild is scheduled when there
      // is no patch, there are constraints and preview is on.
      if (CancelableTask != null)
      {
        _restartRequested = true;
        CancelableTask.Cancel();
      }
      else if (_timer != null)
        return;
      else if (Patch == null && HasConstraints && Preview)
        StartTimerForCreateResult();
    }

    /// <summary>
    /// Any add, remove or reset of constraints re-analyses curves and corners, schedules a rebuild
    /// and discards the current patch. The scheduled callback runs at least 50 ms later, so it sees
    /// the state left here.
    /// </summary>
    private void OnConstraintsCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
    {
      RaisePropertyChanged(nameof(HasConstraints));
      AnalyzeSelectedBoundaryCurves();
      CheckCornerContinuities();
      if (HasConstraints && Preview)
        StartTimerForCreateResult();
      Patch = null;
    }

    public bool InProgress
    {
      get { return _inProgress; }
      set
      {
        if (_inProgress != value)
        {
          _inProgress = value;
          // Turning progress off resets the bar to 0.
          if (!_inProgress)
            ProgressValue = 0;
          RaisePropertyChanged();
        }
      }
    }

    public int ProgressValue
    {
      get { return _progressValue; }
      set
      {
        if (_progressValue != value)
        {
          _progressValue = value;
          RaisePropertyChanged();
        }
      }
    }

    /// <summary>
    /// Raises on every set, changed or not, so bound views re-read it.
    /// </summary>
    public bool UIVisible
    {
      get { return _uiVisible; }
      set
      {
        if (_uiVisible != value)
        {
          _uiVisible = value;
        }

        RaisePropertyChanged();
      }
    }

    public bool UIEnabled
    {
      get { return _uiEnabled; }
      set
      {
        if (_uiEnabled != value)
        {
          _uiEnabled = value;
        }

        RaisePropertyChanged();
      }
    }

    /// <summary>
    /// The change check compares the raw value, but the stored value is clamped to 1e-7..100, so
    /// setting 500 stores 100.
    /// </summary>
    [RhinoNumber(1, MinValue = RhinoMath.ZeroTolerance, NameProperty = nameof(TolName), PromptProperty = nameof(TolPrompt))]
    public double Tol
    {
      get { return Model.Tolerance; }
      set
      {
        if (Model.Tolerance != value)
        {
          Model.Tolerance = RhinoMath.Clamp(value, 1e-7, 100);
          RaisePropertyChanged();
        }
      }
    }
    public string TolName => LocalizeString("Tolerance", 2913);
    public string TolPrompt => LocalizeString("Positional tolerance:", 2914);


    [RhinoNumber(2, MinValue = 0.0, MaxValue = 180.0, NameProperty = nameof(ATolName), PromptProperty = nameof(ATolPrompt))]
    public double ATol
    {
      get { return Model.AngleTolerance; }
      set
      {
        if (Model.AngleTolerance != value)
        {
          // Kept in degrees within 0.01..180; CreateResult and AnalyzeSelectedBoundaryCurves
          // convert it to radians.
          Model.AngleTolerance = RhinoMath.Clamp(value, 0.01, 180);
          RaisePropertyChanged();
        }
      }
    }
    public string ATolName => LocalizeString("AngleTolerance", 2915);
    public string ATolPrompt => LocalizeString("Set angle tolerance in degrees:", 2916);

    [RhinoNumber(3, MinValue = 0.00001, MaxValue = 1.0, NameProperty = nameof(CTolName), PromptProperty = nameof(CTolPrompt))]
    public double CTol
    {
      get { return Model.CurvatureTolerance; }
      set
      {
        if (Model.CurvatureTolerance != value)
        {
          // The setter itself stores the value without clamping.
          Model.CurvatureTolerance = value;
          RaisePropertyChanged();
        }
      }
    }

    [RhinoNumber(4, MinValue = RhinoMath.ZeroTolerance, MaxValue = double.MaxValue,
    NameProperty = nameof(FlatRadiusName), PromptProperty = nameof(FlatRadiusPrompt))]
    public double FlatRadius
    {
      get { return Model.FlatRadius; }
      set
      {
        // Clamped before the comparison, so the stored radius stays at least
        // RhinoMath.ZeroTolerance and the 1.0 / FlatRadius curvature used elsewhere stays finite.
        value = RhinoMath.Clamp(value, RhinoMath.ZeroTolerance, double.MaxValue);
        if (Model.FlatRadius != value)
        {
          Model.FlatRadius = value;
          RaisePropertyChanged();
        }
      }
    }
    public string FlatRadiusName => LocalizeString("FlatRadius", 2728);
    public string FlatRadiusPrompt => LocalizeString("Set radius to be interpreted as flat (that is, having zero curvature)", 2729);

    public string CTolName => LocalizeString("CurvatureTolerance", 3446);
    public string CTolPrompt => LocalizeString("Set curvature tolerance", 3447);

    [RhinoNumber(5, MinValue = 1e-7, MaxValue = 100.0, NameProperty = nameof(ITolName), PromptProperty = nameof(ITolPrompt))]
    public double ITol
    {
      get { return Model.InternalTolerance; }
      set
      {
        if (Model.InternalTolerance != value)
        {
          Model.InternalTolerance = RhinoMath.Clamp(value, 1e-7, 100);
          RaisePropertyChanged();
        }
      }
    }
    public string ITolName => LocalizeString("InternalTolerance", 2917);
    public string ITolPrompt => LocalizeString("Set internal tolerance:", 2918);

    [RhinoNumber(10, MinValue = 0.0, MaxValue = 100.0, NameProperty = nameof(StiffnessName), PromptProperty = nameof(StiffnessPrompt))]
    public double Stiffness
    {
      get { return Model.Stiffness; }
      set
      {
        // Written and raised on every set, even when unchanged, so each set reruns the rebuild
        // decision.
        Model.Stiffness = value;
        RaisePropertyChanged();
      }
    }
    public string StiffnessName => LocalizeString("Stiffness", 2919);
    public string StiffnessPrompt => LocalizeString("Set stiffness [0..100]", 2920);

    [RhinoNumber(13, MinValue = 0, MaxValue = 90, NameProperty = nameof(UVRotationName), PromptProperty = nameof(UVRotationPrompt))]
    public double UVRotation
    {
      get { return Model.UVRotation; }
      set
      {
        // Compared before clamping; stored in degrees within 0..90 and passed to the patch in
        // radians.
        if (value != Model.UVRotation)
        {
          value = RhinoMath.Clamp(value, 0, 90);
          Model.UVRotation = value;
          RaisePropertyChanged();
        }
      }
    }
    public string UVRotationName => LocalizeString("UVRotation", 2921);
    public string UVRotationPrompt => LocalizeString("Set the UV rotation angle [deg]", 2922);

    /// <summary>
    /// Sets both degrees at once and reads back the U degree. The clamp runs before the int cast,
    /// so 4.7 becomes 4 and 15 becomes 11.
    /// </summary>
    public double Degree
    {
      get { return Model.DegreeU; }
      set
      {
        if (Model.DegreeU != value || Model.DegreeV != value)
        {
          Model.DegreeU = Model.DegreeV = (int)RhinoMath.Clamp(value, 3, 11);
          RaisePropertyChanged(nameof(Degree));
          RaisePropertyChanged(nameof(DegreeU));
          RaisePropertyChanged(nameof(DegreeV));
        }
      }
    }

    [RhinoInteger(20, MaxValue = 11, MinValue = 3, NameProperty = nameof(DegreeUName), PromptProperty = nameof(DegreeUPrompt))]
    public int DegreeU
    {
      get { return Model.DegreeU; }
      set
      {
        if (Model.DegreeU != value)
        {
          if (value < 3)
            value = 3;
          if (value > 11)
            value = 11;
          Model.DegreeU = value;

          RaisePropertyChanged();
        }
      }
    }

    public string DegreeUName => LocalizeString("DegreeU", 2923);
    public string DegreeUPrompt => LocalizeString("Set the degree in U-direction:", 2924);

    [RhinoInteger(21, MaxValue = 11, MinValue = 3, NameProperty = nameof(DegreeVName), PromptProperty = nameof(DegreeVPrompt))]
    public int DegreeV
    {
      get { return Model.DegreeV; }
      set
      {
        if (Model.DegreeV != value)
        {
          if (value < 3)
            value = 3;
          if (value > 11)
            value = 11;
          Model.DegreeV = value;

          RaisePropertyChanged();
        }
      }
    }

    public string DegreeVName => LocalizeString("DegreeV", 2925);
    public string DegreeVPrompt => LocalizeString("Set the degree in V-direction:", 2926);

    [RhinoInteger(22, MinValue = 1, MaxValue = 30, NameProperty = nameof(SpansUName), PromptProperty = nameof(SpansUPrompt))]
    public int? SpansU
    {
      // Reads null while a starting surface is set; CreateResult always uses Model.SpansU
      // directly.
      get { return _spansUHasValue ? Model.SpansU : (int?)null; }
      set
      {
        // In MultiBlend the two span counts move together. The mirrored call back into this setter
        // finds both the flag and the value already equal, so it stops after one round. For
        // example, SpansU = 40 stores 30 and sets SpansV = 30, which calls SpansU = 30 and changes
        // nothing.
        if (_spansUHasValue != value.HasValue)
        {
          _spansUHasValue = value.HasValue;
          if (Domain == RhinoVariationalDomain.MultiBlend)
            SpansV = value;
          RaisePropertyChanged();
        }

        if (value.HasValue && value.Value != Model.SpansU)
        {
          Model.SpansU = RhinoMath.Clamp(value.Value, 1, 30);
          if (Domain == RhinoVariationalDomain.MultiBlend)
            SpansV = Model.SpansU;
          RaisePropertyChanged();
        }
      }
    }

    public string SpansUName => LocalizeString("SpansU", 2927);
    public string SpansUPrompt => LocalizeString("Set the initial number of spans in U-direction", 2928);

    [RhinoInteger(23, MinValue = 1, MaxValue = 30, NameProperty = nameof(SpansVName), PromptProperty = nameof(SpansVPrompt))]
    public int? SpansV
    {
      get { return _spansVHasValue ? Model.SpansV : (int?)null; }
      set
      {
        // Mirror of SpansU with the roles swapped, including the MultiBlend coupling.
        if (_spansVHasValue != value.HasValue)
        {
          _spansVHasValue = value.HasValue;
          if (Domain == RhinoVariationalDomain.MultiBlend)
            SpansU = value;
          RaisePropertyChanged();
        }

        if (value.HasValue && value.Value != Model.SpansV)
        {
          Model.SpansV = RhinoMath.Clamp(value.Value, 1, 30);
          if (Domain == RhinoVariationalDomain.MultiBlend)
            SpansU = Model.SpansV;
          RaisePropertyChanged();
        }
      }
    }

    public string SpansVName => LocalizeString("SpansV", 2929);
    public string SpansVPrompt => LocalizeString("Set the initial number of spans in V-direction", 2930);

    [RhinoInteger(30, MinValue = 0, MaxValue = 10, NameProperty = nameof(RefinementsName), PromptProperty = nameof(RefinementsPrompt))]
    public int? Refinements
    {
      // Null when refinements are off, and CreateResult then passes 0. Setting null is ignored,
      // and other values are clamped to 0..10.
      get { return PerformRefinements ? Model.Refinements : (int?)null; }
      set
      {
        if (value.HasValue && Model.Refinements != value)
        {
          Model.Refinements = RhinoMath.Clamp(value.Value, 0, 10);
          RaisePropertyChanged();
        }
      }
    }

    public string RefinementsName => LocalizeString("MaxRefinements", 2931);
    public string RefinementsPrompt => LocalizeString("Set the maximum number of refinements", 2932);

    [RhinoToggle(29, NameProperty = nameof(RefineName))]
    public bool PerformRefinements
    {
      get { return Model.PerformRefinements; }
      set
      {
        if (Model.PerformRefinements != value)
        {
          Model.PerformRefinements = value;
          RaisePropertyChanged();
        }
      }
    }
    public string RefineName => LocalizeString("Refine", 3444);

    [RhinoEnum(40, typeof(RhinoVariationalDomain),
      NameProperty = nameof(DomainName),
      ChoicesProperty = nameof(DomainChoices),
      ChoicesNamesProperty = nameof(DomainChoiceNames))]
    public RhinoVariationalDomain Domain
    {
      get { return Model.Domain; }
      set
      {
        // Dependents are re-raised and both starting-surface commands re-query CanExecute, since
        // neither can run in MultiBlend.
        if (Model.Domain != value)
        {
          Model.Domain = value;
          RaisePropertyChanged();
          RaisePropertyChanged(nameof(SelectedDomainString));
          RaisePropertyChanged(nameof(RotationEnabled));
          _selectInputSurfaceCommand?.UpdateCanExecute();
          _clearInputSurfaceCommand?.UpdateCanExecute();

        }
      }
    }

    public string SelectedDomainString
    {
      // The dictionary indexer throws for a domain that has no display name.
      get => _domainChoiceNames[Domain];
      set
      {
        // Maps a display name back to its domain by scanning. An unknown name leaves the model
        // unchanged but still raises all dependents. It writes Model.Domain directly, so the
        // Domain setter's logic does not run.
        foreach (var o in _domainChoiceNames)
        {
          if (value == o.Value)
            Model.Domain = o.Key;
        }
        RaisePropertyChanged(nameof(SelectedDomainString));
        RaisePropertyChanged(nameof(Domain));
        RaisePropertyChanged(nameof(DegreeEnabled));
        RaisePropertyChanged(nameof(StiffnessEnabled));
        RaisePropertyChanged(nameof(RotationEnabled));
        RaisePropertyChanged(nameof(VSpansEnabled));
        _selectInputSurfaceCommand?.UpdateCanExecute();
        _clearInputSurfaceCommand?.UpdateCanExecute();
      }
    }

    public string DomainName => LocalizeString("Domain", 2937);
    public IEnumerable<object> DomainChoices
    {
      get => domainChoices;
      set
      {
        domainChoices = value;
        RaisePropertyChanged();
        RaisePropertyChanged(nameof(DomainChoiceNames));
      }
    }

    /// <summary>
    /// Rebuilt on each read from DomainChoices in the same order, skipping entries that are not a
    /// named RhinoVariationalDomain.
    /// </summary>
    public IList<string> DomainChoiceNames
    {
      get
      {
        var objects = DomainChoices;
        List<string> names = new List<string>();

        foreach(var o in objects)
        {
          if (o is RhinoVariationalDomain choice && _domainChoiceNames.TryGetValue(choice, out string name))
            names.Add(name);
        }

        return names;
      }
    }

    /// <summary>
    /// Redraws only on change but raises every time. Because Preview is listed in _props without
    /// clearing Patch, switching it on starts a rebuild when there is no current patch.
    /// </summary>
    [RhinoToggle(50, NameProperty = nameof(PreviewName))]
    public bool Preview
    {
      get { return _preview; }
      set
      {
        if (_preview != value) 
        {
          _preview = value;
          Document?.Views.Redraw();
        }
        RaisePropertyChanged();
      }
    }
    public string PreviewName => LocalizeString("Preview", 2938);

    /// <summary>
    /// Created lazily and kept, so the Domain and InputSurface setters can refresh its CanExecute.
    /// </summary>
    [RhinoAction(60, NameProperty = nameof(SelectInputSurfaceName))]
    public ICommand SelectInputSurfaceCommand => _selectInputSurfaceCommand ?? (_selectInputSurfaceCommand = new RelayCommand(SelectInputSurface, CanSelectInputSurface));
    public string SelectInputSurfaceName => LocalizeString("StartingSurface", 2933);

    [RhinoAction(61, NameProperty = nameof(ClearInputSurfaceName))]
    public ICommand ClearInputSurfaceCommand => _clearInputSurfaceCommand ?? (_clearInputSurfaceCommand = new RelayCommand(ClearInputSurface, CanClearInputSurface));
    public string ClearInputSurfaceName => LocalizeString("ClearStartingSurface", 3413);

    [RhinoToggle(62, NameProperty = nameof(PreserveEdgesProperty))]
    public bool? PreserveEdges
    {
      // Null while no starting surface is chosen; setting null leaves the model untouched.
      get => InputSurface != null ? Model.PreserveInputEdges : (bool?)null;
      set
      {
        if (value.HasValue)
          Model.PreserveInputEdges = value.Value;
        RaisePropertyChanged();
      }
    }
    public string PreserveEdgesProperty => LocalizeString("PreserveEdges", 3445);


    public bool? DeleteInput
    {
      // Null when there is no starting surface or history is being recorded.
      get => InputSurface != null && !RecordHistory ? _deleteInput : (bool?)null;
      set
      {
        if (value.HasValue)
          _deleteInput = value.Value;
        RaisePropertyChanged();
      }
    }

    /// <summary>
    /// These availability flags are computed on each read; the Domain, SelectedDomainString and
    /// InputSurface setters raise the relevant ones by name so bound controls refresh.
    /// </summary>
    public bool DegreeEnabled
    {
      get => !(Domain == RhinoVariationalDomain.MultiBlend || InputSurface != null);
    }

    public bool StiffnessEnabled
    {
      get => Domain != RhinoVariationalDomain.MultiBlend;
    }

    public bool RotationEnabled
    {
      get => !(Domain == RhinoVariationalDomain.MultiBlend || Domain == RhinoVariationalDomain.Untrimmed || InputSurface != null);
    }

    public bool USpansEnabled
    {
      get => InputSurface == null;
    }

    public bool VSpansEnabled
    {
      get => !(Domain == RhinoVariationalDomain.MultiBlend || InputSurface != null);
    }


    /// <summary>
    /// InputSurface is listed in _props, so assigning it discards the patch and schedules a
    /// rebuild, besides refreshing every option whose availability depends on it.
    /// </summary>
    internal ObjRef InputSurface 
    {
      get => Model.InputSurface;
      set {
        Model.InputSurface = value;
        _selectInputSurfaceCommand?.UpdateCanExecute();
        _clearInputSurfaceCommand?.UpdateCanExecute();
        RaisePropertyChanged();
        RaisePropertyChanged(nameof(DegreeEnabled));
        RaisePropertyChanged(nameof(USpansEnabled));
        RaisePropertyChanged(nameof(VSpansEnabled));
        RaisePropertyChanged(nameof(RotationEnabled));
        RaisePropertyChanged(nameof(PreserveEdges));
        RaisePropertyChanged(nameof(DeleteInput));
      }
    }

    internal bool MultiThreading 
    { 
      get => _multiThreading;
      set {
        _multiThreading = value;
        RaisePropertyChanged();
      } 
    }

    internal TrulyObservableOrderedSet<ObjRefContinuity> Constraints => Model.ConstraintObjectRefs;

    /// <summary>
    /// The first visual analysis mode shown on a surface or polysurface among the constraints, so
    /// the committed patch can show it too; false when none shows one.
    /// </summary>
    internal bool VisualAnalysisMode(out Rhino.Display.VisualAnalysisMode mode)
    {
      mode = Constraints.Select(o => o.ObjRef.Object()).Where(obj => obj != null && obj.InVisualAnalysisMode())
                        .Where(obj => obj.Geometry is Brep || obj.Geometry is Surface).SelectMany(obj => obj.GetActiveVisualAnalysisModes())
                        .FirstOrDefault();
      return mode != null;
    }

    internal IEnumerable<ObjRefContinuity> AllConstraints => Model.ConstraintObjectRefs;

    /// <summary>
    /// These filtered views are lazy queries over the live collection, so each enumeration re-runs
    /// the filter on current contents.
    /// </summary>
    internal IEnumerable<ObjRefContinuity> CurveConstraints
        => Model.ConstraintObjectRefs.Where(c => c.Type == ObjectType.Curve);

    internal IEnumerable<ObjRefContinuity> PointConstraints
        => Model.ConstraintObjectRefs.Where(c => c.Type == ObjectType.Point);

    internal IEnumerable<ObjRefContinuity> MeshConstraints
        => Model.ConstraintObjectRefs.Where(c => c.Type == ObjectType.Mesh);
    internal IEnumerable<ObjRefContinuity> PointCloudConstraints
        => Model.ConstraintObjectRefs.Where(c => c.Type == ObjectType.PointSet);


    internal IEnumerable<ObjRefContinuity> InternalConstraints
        => Model.ConstraintObjectRefs.Where(c => c.Continuity == PatchContinuity.Internal);

    /// <summary>
    /// Curves marked Internal; Intersect also drops duplicates by the elements' equality.
    /// </summary>
    internal IEnumerable<ObjRefContinuity> InternalCurveConstraints => InternalConstraints.Intersect(CurveConstraints);

    /// <summary>
    /// Every curve not marked Internal counts as a boundary, whatever its G0, G1 or G2 level.
    /// </summary>
    internal IEnumerable<ObjRefContinuity> BoundaryCurveConstraints
        => CurveConstraints.Where(c => c.Continuity != PatchContinuity.Internal);
    public bool HasConstraints => Constraints.Count > 0;


    public static Point3d GetPointLocation(GeometryBase geometry)
    {
      // there are several geometry that can represent a Rhino "point object"
      Point3d pt = Point3d.Unset;
      if (null != geometry)
      {
        if (geometry is Point pointGeom)
        {
          pt = pointGeom.Location;
        }
      }
      return pt;
    }

    /// <summary>
    /// Cached answer, where null means recompute; RaisePropertyChanged clears it on every call.
    /// </summary>
    private bool? _supportsMatchedParameterization;
    internal bool SupportsMatchedParameterization
    {
      get
      {
        if (!_supportsMatchedParameterization.HasValue)
        {
          // Only the Untrimmed domain with no corner warnings of any kind can qualify. Past that,
          // the constraint builder and Brep.SupportsMatchedParameterization decide, and a failed
          // build counts as no.
          if (Domain != RhinoVariationalDomain.Untrimmed)
            _supportsMatchedParameterization = false;

          else if (G0Warnings.Any() || G1Warnings.Any() || G2Warnings.Any())
            _supportsMatchedParameterization = false;

          else
          {
            var curves = BoundaryCurveConstraints.Select(o => o.ObjRef.Curve());
            var continuities = BoundaryCurveConstraints.Select(o => Get(o.Continuity));
            var internalCurves = InternalCurveConstraints.Select(o => o.ObjRef.Curve());

            if (!Brep.CreateVariationalCurveConstraints(curves, continuities, internalCurves, Tol, Document.ModelAngleToleranceRadians, out var constraints, out var internalConstraints, out var error))
              _supportsMatchedParameterization = false;
            else
              _supportsMatchedParameterization = Brep.SupportsMatchedParameterization(constraints, Tol);
          }
        }
        return _supportsMatchedParameterization.Value;
      }
    }

    /// <summary>
    /// While this runs, _analyzingCurves blocks StartTimerForCreateResult and CreateResult, so the
    /// Domain and PerformRefinements changes made here do not start a rebuild.
    /// </summary>
    private void AnalyzeSelectedBoundaryCurves()
    {
      try
      {
        _analyzingCurves = true;
        var curves = BoundaryCurveConstraints.Select(o => o.ObjRef.Curve());
        var continuities = BoundaryCurveConstraints.Select(o => Get(o.Continuity));
        var internalCurves = InternalCurveConstraints.Select(o => o.ObjRef.Curve());

        if (!Brep.CreateVariationalCurveConstraints(curves, continuities, internalCurves, Tol,
          Document.ModelAngleToleranceRadians, out var constraints, out var internalConstraints, out var error))
        {
          return;
        }

        if (Brep.CheckVariationalCurveConstraints(constraints, Tol, RhinoMath.ToRadians(ATol), CTol, 1.0 / FlatRadius,
          Domain == RhinoVariationalDomain.Untrimmed,
          out IList<TextDot> G0Warnings, out IList<TextDot> G1Warnings, out IList<TextDot> G2Warnings))
        {
          this.G0Warnings.Clear();
          this.G0Warnings.AddRange(G0Warnings);
          this.G1Warnings.Clear();
          this.G1Warnings.AddRange(G1Warnings);
          this.G2Warnings.Clear();
          this.G2Warnings.AddRange(G2Warnings);
        }

        // With no point list, this only appends each non-internal mesh's naked edges as G0 curve
        // constraints, so meshes count toward the four-sided and MultiBlend checks below.
        CreateMeshConstraints(null, constraints);
        
        // With nothing to analyse, the choices and Domain are left as they are.
        if (constraints.Count == 0 && internalConstraints.Count == 0 &&
          PointConstraints.Count() == 0 && MeshConstraints.Count() == 0 && PointCloudConstraints.Count() == 0)
        {
          return;
        }

        
        var allCurves = new List<Curve>(constraints.Count + internalConstraints.Count);
        allCurves.AddRange(constraints.Select(c => c.Curve));
        allCurves.AddRange(internalConstraints.Select(i => i.Curve));

        // Only the first analysis may switch a nearly planar set of inputs to Projected.
        if (_domainChangeAllowed && InputCurvesAreMoreOrLessFlat(allCurves))
          Domain = RhinoVariationalDomain.Projected;

        bool overlapWarning = false;
        // Exactly four boundary constraints that SortCurves chains into one loop of four segments,
        // where the first segment's start meets the last segment's end within Tol, set
        // overlapWarning; reversed segments take the opposite end. With Tol 0.01, a gap of 0.004
        // between those ends sets it and a gap of 0.02 does not.
        if (constraints.Count == 4)
        {
          var sortCurvesSucceeded = Rhino.Geometry.Curve.SortCurves(constraints.Select(c => c.Curve).ToArray(), Tol, out IList<IList<Rhino.Geometry.Curve.SortedSegment>> overlaps);
          if (sortCurvesSucceeded && overlaps.Count == 1)
          {
            var segments = overlaps[0];
            if (segments.Count == 4)
            {
              var c0 = constraints[segments[0].CurveId].Curve;
              var c3 = constraints[segments[3].CurveId].Curve;
              var p0 = segments[0].Reversed ? c0.PointAtEnd : c0.PointAtStart;
              var p3 = segments[3].Reversed ? c3.PointAtStart : c3.PointAtEnd;
              overlapWarning = p0.DistanceTo(p3) < Tol;
            }
          }
        }

        // Projected and Molded are always offered, Untrimmed only when overlapWarning is set, and
        // MultiBlend only when CanEnableMultiBlend allows it.
        var choices = new List<object>(4) { RhinoVariationalDomain.Projected, RhinoVariationalDomain.Molded };
        if (overlapWarning)
          choices.Add(RhinoVariationalDomain.Untrimmed);
        if (CanEnableMultiBlend(constraints.Select(c => c.Curve).ToList()))
          choices.Add(RhinoVariationalDomain.MultiBlend);

        DomainChoices = choices;
        // On the first analysis, overlapWarning switches to Untrimmed with refinements on unless
        // MultiBlend is chosen, and an unavailable Domain falls back to Molded. On later analyses,
        // an unavailable Domain falls back to Projected or Molded by flatness, and refinements are
        // turned off.
        if (_domainChangeAllowed)
        {
          if (overlapWarning && Domain != RhinoVariationalDomain.MultiBlend)
          {
            Domain = RhinoVariationalDomain.Untrimmed;
            PerformRefinements = true;
          }
          else if (!choices.Contains(Domain))
            Domain = RhinoVariationalDomain.Molded;
        }
        else if (!choices.Contains(Domain))
        {
          Domain = InputCurvesAreMoreOrLessFlat(allCurves) ? RhinoVariationalDomain.Projected : RhinoVariationalDomain.Molded;
          PerformRefinements = false;
        }

      }
      finally
      {
        // Runs on early returns too, so domain switching is allowed at most during the first call.
        _analyzingCurves = false;
        _domainChangeAllowed = false;
      }
    }

    /// <summary>
    /// Each curve gives five points at normalized parameters 0, 0.2, 0.4, 0.8 and 1, and every
    /// point constraint adds its location; with no points the answer is false.
    /// </summary>
    bool InputCurvesAreMoreOrLessFlat(IReadOnlyList<Curve> allCurves)
    {
      var allPoints = new Point3dList(allCurves.Count * 5);
      var parameterSeed = new double[] { 0, 0.2, 0.4, 0.8, 1 };
      foreach (var curve in allCurves)
      {
        foreach (var seed in parameterSeed)
        {
          var t = curve.Domain.ParameterAt(seed);
          allPoints.Add(curve.PointAt(t));
        }
      }
      allPoints.AddRange(PointConstraints.Select(o => o.ObjRef.Point().Location));

      if (allPoints.Count == 0)
        return false;

      // The upper 3x3 of a zero Transform serves as the covariance matrix: the average of v times
      // v transposed over all points, where v is the offset from the centroid.
      Transform a = Transform.ZeroTransformation;
      var center = new Point3d(0, 0, 0);
      foreach (var p in allPoints)
        center += p;
      center /= allPoints.Count;

      foreach (var p in allPoints)
      {
        var v = p - center;
        for (int i = 0; i < 3; i++)
        {
          for (int j = 0; j < 3; j++)
            a[i, j] += v[i] * v[j];
        }
      }
      for (int i = 0; i < 3; i++)
      {
        for (int j = 0; j < 3; j++)
          a[i, j] /= allPoints.Count;
      }
      

      // Column i of u is taken as the axis paired with s[i]; a failed decomposition counts as not
      // flat.
      if (!a.DecomposeSymmetric(out Transform u, out Vector3d s))
        return false;

      var v1 = new Vector3d[3];
      for (int i = 0; i < 3; i++)
        v1[i] = new Vector3d(u[0, i], u[1, i], u[2, i]);

      // The axes with the two largest s values span the fitting plane through the centroid,
      // leaving the least spread direction as its normal.
      var w1 = Vector3d.Unset;
      var w2 = Vector3d.Unset;
      var maxSize = 0.0;
      var bestIndex = -1;
      for (int i = 0; i < 3; i++)
      {
        var size = s[i];
        if (size > maxSize)
        {
          bestIndex = i;
          maxSize = size;
          w1 = v1[i];
        }
      }

      maxSize = 0.0;
      for (int i = 0; i < 3; i++)
      {
        if (i == bestIndex)
          continue;
        var size = s[i];
        if (size > maxSize)
        {
          maxSize = size;
          w2 = v1[i];
        }
      }


      // Curves are boxed in the plane's frame, and point constraints are remapped into plane space
      // to match.
      var plane = new Plane(center, w1, w2);
      var box = BoundingBox.Empty;
      foreach (var i in allCurves)
        box.Union(i.GetBoundingBox(plane));
      foreach (var i in PointConstraints)
      {
        var ptRef = i.ObjRef;
        var pt = ptRef.Point().Location;
        plane.RemapToPlaneSpace(pt, out Point3d p1);
        box.Union(p1);
      }

      var size2 = box.Diagonal;
      var axes = new[] { size2.X, size2.Y, size2.Z };
      var min = axes.Min();
      var max = axes.Max();

      // Flat when the thinnest box extent is under 5% of the largest: extents 100, 80 and 4 give 4
      // < 5, so true, while 100, 80 and 6 give false.
      return min < 0.05 * max;
    }

    /// <summary>
    /// Needs at least three boundary curves. With internal constraints present, it allows only one
    /// point constraint and no internal curve, or no point constraint and one internal curve that
    /// is linear within Tol. Any other mix, such as two points or an internal mesh alone, returns
    /// false.
    /// </summary>
    private bool CanEnableMultiBlend(IList<Curve> mergedEdges)
    {
      if (mergedEdges.Count < 3)
        return false;
      if (!InternalConstraints.Any())
        return true;

      var pn = PointConstraints.Count();
      var un = InternalCurveConstraints.Count();
      if (pn == 1 && un == 0)
        return true;
      if (pn == 0 && un == 1)
      {
        var uc = InternalCurveConstraints.FirstOrDefault()?.ObjRef?.Curve();
        if (uc != null && uc.IsLinear(Tol))
          return true;
      }
      return false;
    }

    /// <summary>
    /// Passes the restore-on-cancel patch to ShowHideInputPatch with false and always reports
    /// success.
    /// </summary>
    internal Result RestorePatch()
    {
      PatchCommand.ShowHideInputPatch(Document, RestorePatchOnCancel, false);
      return Result.Success;
    }

    /// <summary>
    /// Runs the patch command by script with this view model and the Add action set on the shared
    /// command instance; the finally block clears that state even if the script throws. The leading
    /// underscore runs the command by its English name, and the most-recently-used command list is
    /// turned off around the call.
    /// </summary>
    public Result AddResult()
    {
      PatchCommand.Instance.ViewModel = this;
      PatchCommand.Instance.Action = PatchCommand.CommandAction.Add;
      bool ret = false;
      try
      {
        uint sn = Document.RuntimeSerialNumber;
        UnsafeNativeMethods.RHC_EnableMruCommandList(sn, false);
        ret = RhinoApp.RunScript(sn, $"_{PatchCommand.Instance.EnglishName}", null, false);
        UnsafeNativeMethods.RHC_EnableMruCommandList(sn, true);
      }
      finally
      {
        PatchCommand.Instance.ViewModel = null;
        PatchCommand.Instance.Action = PatchCommand.CommandAction.Default;
      }
      return ret ? Result.Success : Result.Failure;
    }

    /// <summary>
    /// The collection-changed handler is suspended while the selection command fills
    /// Model.ConstraintObjectRefs, so adding many objects does not analyse per item; one
    /// AnalyzeSelectedBoundaryCurves call follows instead. A failed script returns Cancel rather
    /// than Failure.
    /// </summary>
    public Result AddConstraints(RunMode mode = RunMode.Interactive)
    {
      UIVisible = false;
      SelectingConstraints = true;
      bool ret = false;
      try
      {
        using (new SuspendCollectionChangedEventHandler<ObjRefContinuity>(new NotifyCollectionChangedEventHandler(OnConstraintsCollectionChanged), Model.ConstraintObjectRefs, true))
        {
          PatchCommand.Instance.ViewModel = this;
          PatchCommand.Instance.Action = PatchCommand.CommandAction.Select;
          PatchCommand.Instance.Collection = Model.ConstraintObjectRefs;
          try
          {
            uint sn = Document.RuntimeSerialNumber;
            UnsafeNativeMethods.RHC_EnableMruCommandList(sn, false);
            // A leading dash runs the command's command-line form for scripted mode.
            var scripted = mode == RunMode.Scripted ? "-" : string.Empty;
            ret = RhinoApp.RunScript(sn, $"_{scripted}{PatchCommand.Instance.EnglishName}", null, false);
            UnsafeNativeMethods.RHC_EnableMruCommandList(sn, true);
          }
          finally
          {
            PatchCommand.Instance.ViewModel = null;
            PatchCommand.Instance.Action = PatchCommand.CommandAction.Default;
            PatchCommand.Instance.Collection = null;
          }
          AnalyzeSelectedBoundaryCurves();
          UIVisible = true;
        }
      } 
      finally
      {
        InitialSelection = false;
        SelectingConstraints = false;
        Document.Views.Redraw();
        RhinoApp.SetFocusToMainWindow();
      }
      return ret ? Result.Success : Result.Cancel;
    }

    /// <summary>
    /// Maps patch continuity to the Brep enum: Internal to None, G0 to C0_continuous, and G1 and G2
    /// to their geometric forms; any other value throws.
    /// </summary>
    private Continuity Get(PatchContinuity c)
    {
      switch (c)
      {
        case PatchContinuity.Internal:
          return Continuity.None;
        case PatchContinuity.G0:
          return Continuity.C0_continuous;
        case PatchContinuity.G1:
          return Continuity.G1_continuous;
        case PatchContinuity.G2:
          return Continuity.G2_continuous;
      }
      throw new ArgumentOutOfRangeException(nameof(c));
    }

    /// <summary>
    /// Reverse mapping, many to one: the C and G forms and their locus variants fold into G0, G1 or
    /// G2, and every other value, including None, becomes Internal.
    /// </summary>
    private PatchContinuity Get(Continuity c)
    {
      switch (c)
      {
        case Continuity.C0_continuous:
        case Continuity.C0_locus_continuous:
          return PatchContinuity.G0;
        case Continuity.C1_continuous:
        case Continuity.G1_continuous:
        case Continuity.C1_locus_continuous:
        case Continuity.G1_locus_continuous:
          return PatchContinuity.G1;
        case Continuity.C2_continuous:
        case Continuity.G2_continuous:
        case Continuity.C2_locus_continuous:
        case Continuity.G2_locus_continuous:
          return PatchContinuity.G2;
      }
      return PatchContinuity.Internal;
    }

    /// <summary>
    /// Static, so one live computation is shared across all instances; CreateResult will not start
    /// while it exists uncancelled, and CreateResult's finally block disposes and clears it.
    /// </summary>
    internal static Rhino.Input.Custom.GetCancel CancelableTask { get; private set; }

    /// <summary>
    /// Adds constraints derived from mesh constraints into whichever lists are given. An Internal
    /// mesh contributes all its topology vertices as points. Any other mesh contributes its naked
    /// boundary polylines as G0 curves and, as points, each vertex of an edge shared by exactly two
    /// faces, deduplicated by the set.
    /// </summary>
    private bool CreateMeshConstraints(List<Brep.PointConstraint> pointConstraints, IList<Brep.CurveConstraint> curveConstraints)
    {
      if (pointConstraints == null && curveConstraints == null)
        return true;
      foreach (var meshRef in MeshConstraints)
      {
        var mesh = meshRef.ObjRef?.Mesh();
        if (mesh != null)
        {
          if (meshRef.Continuity == PatchContinuity.Internal)
          {
            if (pointConstraints != null)
            {
              pointConstraints.AddRange(mesh.TopologyVertices.Select(v => new Brep.PointConstraint(v)));
            }
          }
          else
          {
            if (curveConstraints != null)
            {
              var nakedPolylines = mesh.GetNakedEdges();
              if (nakedPolylines != null && nakedPolylines.Length > 0)
              {
                foreach (var polyline in nakedPolylines)
                {
                  var c = new PolylineCurve(polyline);
                  curveConstraints.Add(new Brep.CurveConstraint(c, Continuity.C0_continuous));
                }
              }
            }
            if (pointConstraints != null)
            {
              var uniqueVertices = new HashSet<int>();
              for (int i = 0; i < mesh.TopologyEdges.Count; i++)
              {
                if (mesh.TopologyEdges.GetConnectedFaces(i).Length == 2)
                {
                  var vertices = mesh.TopologyEdges.GetTopologyVertices(i);
                  uniqueVertices.Add(vertices.I);
                  uniqueVertices.Add(vertices.J);
                }
              }
              pointConstraints.AddRange(uniqueVertices.Select(vi => new Brep.PointConstraint(mesh.TopologyVertices[vi])));
            }
          }
        }
      }
      // The counts include entries already in the lists before the call, so true does not mean a
      // mesh added anything; both lists null returns true early.
      return (pointConstraints?.Count ?? 0) + (curveConstraints?.Count ?? 0) > 0;
    }

    /// <summary>
    /// Returns null without computing when there are no constraints, while curves are being
    /// analysed, or while another computation is still live.
    /// </summary>
    internal Brep CreateResult()
    {
      if (Model.ConstraintObjectRefs.Count == 0)
        return null;

      if (_analyzingCurves)
        return null;

      if(CancelableTask != null && !CancelableTask.Token.IsCancellationRequested)
        return null;

      Brep result = null;
      try
      {
        // The UI stays visible but disabled for the run; the finally block re-enables it on every
        // path, including the error return.
        UIVisible = true;
        UIEnabled = false;

        result = null;
        var curves = BoundaryCurveConstraints.Select(o => o.ObjRef.Curve());
        var continuities = BoundaryCurveConstraints.Select(o => Get(o.Continuity));
        var internalCurves = InternalCurveConstraints.Select(o => o.ObjRef.Curve());
        if (!Brep.CreateVariationalCurveConstraints(curves, continuities, internalCurves, Tol,
          Document.ModelAngleToleranceRadians, 
          out IList<Brep.CurveConstraint> constraints, 
          out IList<Brep.CurveConstraint> internalConstraints,
          out string error))
        {
          // The Error setter also echoes the message to the command line.
          Error = error;
          return null;
        }

        var pointConstraints = new List<Brep.PointConstraint>();
        foreach (var ptRef in PointConstraints)
        {
          var point = ptRef.ObjRef?.Point();
          if (point != null)
            pointConstraints.Add(new Brep.PointConstraint(point.Location));
        }

        // Each point of a point cloud becomes its own point constraint.
        foreach (var objRef in PointCloudConstraints)
        {
          var pointCloud = objRef.ObjRef?.PointCloud();
          if (pointCloud != null)
          {
            for (int i = 0; i < pointCloud.Count; i++)
            {
              pointConstraints.Add(new Brep.PointConstraint(pointCloud[i].Location));
            }
          }
        }

        CreateMeshConstraints(pointConstraints, constraints);

        // FlatRadius becomes a curvature through its reciprocal, and both angles go in as radians;
        // for example, an ATol of 1 degree is about 0.01745 rad.
        var surfaceSettings = new Brep.VariationalPatchSettings
        {
          Tolerance = Tol,
          InternalTolerance = ITol,
          AngleToleranceRadians = RhinoMath.ToRadians(ATol),
          CurvatureRelativeTolerance = CTol,
          CurvatureZeroTolerance = 1.0/FlatRadius,
          Bending = Model.Bending(),
          Stretching = Model.Stretching(),
          RocBending = Model.RocBending(),
          DegreeU = DegreeU,
          DegreeV = DegreeV,
          SpanCountU = Model.SpansU,
          SpanCountV = Model.SpansV,
          MaxRefinements = Refinements ?? 0,
          Domain = Domain,
          UVRotation = RhinoMath.ToRadians(UVRotation),
          InitialSurface = InputSurface?.Surface()?.ToNurbsSurface(),
          PreserveEdges = PreserveEdges ?? false
        };

        // Cleared before the run; empty strings are not written to the command line.
        Error = Warning = string.Empty;
        G1 = G2 = G0 = G0Internal = null;

        // Scripted runs report progress through the command prompt, while interactive runs send
        // progress to ProgressValue on the UI thread.
        CancelableTask = new GetCancel { ProgressReporting = false };
        System.IProgress<double> progress = null;
        if (Mode == RunMode.Scripted)
        {
          CancelableTask.ProgressReporting = true;
          CancelableTask.ProgressMessage = LocalizeString("Generating surface...", 2940);
          CancelableTask.SetCommandPrompt(CancelableTask.ProgressMessage);
          progress = CancelableTask.Progress;
        }
        else
          progress = new PatchProgress(this);

        InProgress = true;
        
        
        // The patch is computed on a worker thread with the cancel token. When Wait returns
        // Result.Cancel, the brep and continuity flags are not taken.
        var task = Task.Run(() =>
        {
          var brep = Brep.CreateVariationalPatch(Document, constraints, internalConstraints, pointConstraints, surfaceSettings, MultiThreading, CancelableTask.Token, progress, out var r);
          return new Tuple<Brep, Brep.VariationalPatchResult>(brep, r);
        }, CancelableTask.Token);        
        
        var resp = CancelableTask.Wait(task, Document);
        
        
        Warning = task.Result.Item2.Warning;
        Error = task.Result.Item2.Error;

        if (resp != Result.Cancel && task.Result != null)
        {
          result = task.Result.Item1;
          G0Internal = task.Result.Item2.G0Int;
          G0 = task.Result.Item2.G0;
          G1 = task.Result.Item2.G1;
          G2 = task.Result.Item2.G2;
          RaisePropertyChanged(nameof(G0Internal));
          RaisePropertyChanged(nameof(G0));
          RaisePropertyChanged(nameof(G1));
          RaisePropertyChanged(nameof(G2));
        }

      }
      finally
      {
        // Always undoes the run state, and disposing and clearing CancelableTask lets the next
        // rebuild start. VisualAnalysisMode is not listed in _props, so raising it only notifies
        // listeners.
        InProgress = false;
        UIEnabled = true;
        CancelableTask?.Dispose();
        CancelableTask = null;
        RaisePropertyChanged("VisualAnalysisMode");
      }

      return result;
    }

    internal PatchGECDataProvider GECBridge { get; set; }

    /// <summary>
    /// Tears the session down. It leaves the active list, cancels any computation and passes both
    /// held patches to ShowHideInputPatch with false. It then clears constraints and the starting
    /// surface with notifications suppressed, so no rebuild is scheduled, and finally unhooks every
    /// event, including a pending idle cancel.
    /// </summary>
    internal void Reset()
    {
      _activeViewModels.Remove(this);

      RecordHistory = false;
      CancelableTask?.Cancel();
      GECBridge?.Dispose();
      GECBridge = null;
      G2 = G1 = G0 = G0Internal = null;
      if (InputPatch != null)
      {
        PatchCommand.ShowHideInputPatch(Document, InputPatch, false);
      }

      InputPatch = null;
      if (RestorePatchOnCancel != null)
      {
        PatchCommand.ShowHideInputPatch(Document, RestorePatchOnCancel, false);
      }

      RestorePatchOnCancel = null;
      using (new SuspendNotifications(this))
      {
        ClearConstraints();
        ClearInputSurface();
      }

      RhinoDoc.DeleteRhinoObject -= OnDeleteRhinoObject;
      RhinoDoc.AddRhinoObject -= OnAddRhinoObject;
      RhinoDoc.UndeleteRhinoObject -= OnAddRhinoObject;
      RhinoApp.EscapeKeyPressed -= OnEscPressed;
      Rhino.Commands.Command.UndoRedo -= OnUndoRedo;
      RhinoApp.Idle -= CancelAfterUndoRedo;

      Model.ConstraintObjectRefs.CollectionChanged -= OnConstraintsCollectionChanged;
    }

    internal int GetObjectCount() { return AllConstraints.Count(); }
    /// <summary>
    /// Makes the span counts visible values again and discards the patch; raising Preview lets a
    /// rebuild be scheduled outside Reset.
    /// </summary>
    internal void ClearInputSurface()
    {
      if (InputSurface != null)
        InputSurface.Dispose();
      InputSurface = null;
      _spansUHasValue = _spansVHasValue = true;
      RaisePropertyChanged(nameof(SpansU));
      RaisePropertyChanged(nameof(SpansV));
      Patch = null;
      RaisePropertyChanged(nameof(Preview));
      Document.Views.Redraw();
    }

    private ICommand _clearConstraintsCommand;
    public ICommand ClearConstraintsCommand => _clearConstraintsCommand ?? (_clearConstraintsCommand = new RelayCommand(ClearConstraints, CanClearConstraints));
    internal bool CanClearConstraints()
    {
      return Model?.ConstraintObjectRefs != null && Model.ConstraintObjectRefs.Count > 0;
    }

    /// <summary>
    /// Clearing the collection also fires its change handler in interactive mode; raising Preview
    /// then reaches the rebuild logic, which schedules nothing because there are no constraints.
    /// </summary>
    internal void ClearConstraints()
    {
      Model.ConstraintObjectRefs.Clear();
      Patch = null;
      RaisePropertyChanged(nameof(Preview));
      RaisePropertyChanged(nameof(HasConstraints));
      Document.Views.Redraw();
    }

    private ICommand _selectConstraintsCommand;
    public ICommand SelectConstraintsCommand =>
        _selectConstraintsCommand ?? (_selectConstraintsCommand = new RelayCommand(SelectCurves, CanSelectCurves));

    public bool SelectingConstraints { get; private set; }

    internal void SelectCurves()
    {
      AddConstraints();
    }

    internal bool CanSelectCurves()
    {
      return true;
    }

    /// <summary>
    /// Both commands are unavailable in MultiBlend, and at most one of the two is available at a
    /// time.
    /// </summary>
    internal bool CanSelectInputSurface()
    {
      return InputSurface == null && Domain != RhinoVariationalDomain.MultiBlend;
    }

    internal bool CanClearInputSurface()
    {
      return InputSurface != null && Domain != RhinoVariationalDomain.MultiBlend;
    }

    private bool _analyzingCurves;

    /// <summary>
    /// Hides the UI while the user picks one surface, looping past results other than an object or
    /// cancel. Cancel, or a pick count other than one, returns before the patch and span updates
    /// after the finally block.
    /// </summary>
    internal void SelectInputSurface()
    {
      try
      {
        UIVisible = false;
        var go = new GetObject();
        go.GeometryFilter = ObjectType.Surface;
        go.SetCommandPrompt(LocalizeString("Select starting surface", 2939));
        while (true)
        {
          var rc = go.Get();
          if (rc == GetResult.Cancel)
            return;
          if (rc == GetResult.Object)
            break;
        }

        if (go.ObjectCount != 1)
          return;

        Thread.Sleep(_timeSpanMilliseconds); // take a breath for other events to kick in, like OnDeleteRhinoObject
        var result = go.Object(0);
        // The picked object is deselected in the document, since the select flag is false.
        Document?.Objects.Select(result, false);
        InputSurface = result;
      }
      finally
      {
        UIVisible = true;
      }
      Patch = null;
      // Span counts read as null while a starting surface is set; the model keeps its values.
      SpansV = SpansU = null;
      RaisePropertyChanged(nameof(Preview));
    }

    private Brep _patch;

    /// <summary>
    /// Setting null also clears the continuity flags that describe the old surface. Patch is not
    /// listed in _props, so assigning it never schedules a rebuild by itself.
    /// </summary>
    public Brep Patch
    {
      get { return _patch; }
      set
      {
        _patch = value;
        if (_patch == null)
          G2 = G1 = G0 = G0Internal = null;
        RaisePropertyChanged();
      }
    }

    private string _warning;

    /// <summary>
    /// Non-empty warnings, like errors below, are also printed on the command line.
    /// </summary>
    public string Warning
    {
      get { return _warning; }
      private set
      {
        _warning = value;
        RaisePropertyChanged();

        if (!string.IsNullOrEmpty(_warning))
          RhinoApp.WriteLine(_warning);
      }
    }

    private string _error;

    public string Error
    {
      get { return _error; }
      private set
      {
        _error = value;
        RaisePropertyChanged();

        if (!string.IsNullOrEmpty(_error))
          RhinoApp.WriteLine(_error);
      }
    }

    public PatchModel Model { get; }
    public RunMode Mode { get; }
    public ObjRef InputPatch { get; internal set; }
    public ObjRef RestorePatchOnCancel { get; internal set; }

    /// <summary>
    /// The patch object's id is stored as ints in slot 0 of the history record before the model
    /// writes its own data.
    /// </summary>
    internal bool RecordHistoryRecord(Guid forObject, HistoryRecord hr)
    {
      var ids = PatchCommand.ToIntArray(forObject);
      hr.SetInts(0, ids);
      return Model.RecordHistory(hr);
    }

    /// <summary>
    /// Declines to replay onto a patch that an active view model is editing. Otherwise it analyses
    /// without domain switching, builds the patch synchronously and replaces the first result's
    /// geometry. The model copy is attached to the object on the next idle rather than now.
    /// </summary>
    internal bool ReplayHistoryRecord(RhinoObject obj, ReplayHistoryData hr)
    {
      if (_activeViewModels.Where(vm => vm.InputPatch != null).Any(vm => vm.InputPatch.ObjectId == obj.Id))
        return false;

      _domainChangeAllowed = false;
      AnalyzeSelectedBoundaryCurves();

      var brep = CreateResult();
      if (brep != null && brep.IsValid)
      {
        if (hr?.Results?[0] == null)
          return false;
        if (hr.Results[0].UpdateToBrep(brep, null))
        {
          _objId = obj.Id;
          _model2 = Model.Duplicate();
          RhinoApp.Idle += SwapUserData;
          return true;
        }
      }
      return false;
    }

    private PatchModel _model2;

    /// <summary>
    /// Runs once: it unhooks itself, finds the object in the active document, replaces its first
    /// PatchModel user data with the copy and commits. It clears the handoff fields whether or not
    /// the object was found.
    /// </summary>
    private void SwapUserData(object sender, EventArgs args)
    {
      RhinoApp.Idle -= SwapUserData;
      if (_model2 != null)
      {
        var obj = RhinoDoc.ActiveDoc.Objects.Find(_objId);
        if (obj != null)
        {
          var userData = obj.Attributes.UserData.Where(o => o is PatchModel).FirstOrDefault();
          if (userData != null)
            obj.Attributes.UserData.Remove(userData);
          obj.Attributes.UserData.Add(_model2);
          obj.CommitChanges();
        }
      }
      
      _model2 = null;
      _objId = Guid.Empty;
    }

    /// <summary>
    /// Static, shared by every instance of the view model.
    /// </summary>
    private static readonly List<PatchViewModel> _activeViewModels = new List<PatchViewModel>();

    /// <summary>
    /// Defaults come from a fresh PatchModel and go through the public setters, so clamping and
    /// rebuild scheduling apply to each one. Domain, Preview, PerformRefinements and the starting
    /// surface are left as they are.
    /// </summary>
    internal void ResetToDefaults()
    {
      var model = new PatchModel();
      Tol= model.Tolerance;
      ATol = model.AngleTolerance;
      CTol = model.CurvatureTolerance;
      FlatRadius = model.FlatRadius;
      ITol = model.InternalTolerance;
      Degree = model.DegreeU;
      DegreeU = model.DegreeU;
      DegreeV = model.DegreeV;
      SpansU = model.SpansU;
      SpansV = model.SpansV;
      Refinements = model.Refinements;
      Stiffness = model.Stiffness;
      UVRotation = model.UVRotation;
    }
  }
}
