/*
 * Holds the settings and constraint list for a fill-surface command and builds a variational patch
 * from them through Brep.CreateVariationalPatch. Curves, brep edges and points are kept in
 * m_constraints, each with a continuity; tolerances and surface settings are clamped properties.
 * Changing the constraint set or any property named in m_props clears Patch and starts a one-shot
 * timer. When the timer fires, and Preview is on, it waits for any running command to finish,
 * rebuilds Patch on the UI thread and redraws at the next idle. Document delete, add and undelete
 * events park and restore constraints, and the history methods write and read the same fixed
 * layout of values.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using Rhino;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime.Notifications;
using Rhino.UI;

internal class FillSrfViewModel : CommandViewModel, IDisposable
{
  /// <summary>
  /// Each result flag is a plain bool paired with a has-value flag so the public property can be
  /// nullable while the bool can still be passed by ref to CreateVariationalPatch.
  /// </summary>
  private bool g0;
  private bool g0hasvalue;
  private bool g1;
  private bool g1hasvalue;
  private bool g2;
  private bool g0Internal;
  private bool g0InternalHasValue;
  private Brep m_patch;
  private string m_warning;
  private string m_error;

  private double _tol { get; set; }
  private double _atol { get; set; }
  private double _itol { get; set; }

  public bool? G0
  {
    // Null means no flag is known for the current Patch, either because there is none or because
    // no constraint asks for this level.
    get { return g0hasvalue ? g0 : (bool?)null; }
    set
    {
      g0hasvalue = value.HasValue;
      if (g0hasvalue) g0 = value.Value;
      RaisePropertyChanged("G0");
    }
  }

  public bool? G1
  {
    get { return g1hasvalue ? g1 : (bool?)null; }
    set
    {
      g1hasvalue = value.HasValue;
      if (g1hasvalue) g1 = value.Value;
      RaisePropertyChanged("G1");
    }
  }

  public bool? G2
  {
    get { return g2hasvalue ? g2 : (bool?)null; }
    set
    {
      g2hasvalue = value.HasValue;
      if (g2hasvalue) g2 = value.Value;
      RaisePropertyChanged("G2");
    }
  }

  public bool? G0Internal
  {
    get { return g0InternalHasValue ? g0Internal : (bool?)null; }
    set
    {
      g0InternalHasValue = value.HasValue;
      if (g0InternalHasValue)
      {
        g0Internal = value.Value;
      }
      RaisePropertyChanged("G0Internal");
    }
  }

  /// <summary>
  /// Static, so it is shared by every view model: new ObjRefContinuity buttons start at this value,
  /// and it follows the last continuity picked on any button.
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

  private double _stretch { get; set; } = 0.0;
  private double _bend { get; set; } = 0.0;
  private double _rocbend { get; set; } = 1.0;
  private double _uvRotation { get; set; } = 0.0;
  private int _degree { get; set; } = 5;
  private int _degreeU { get; set; } = 5;
  private int _degreeV { get; set; } = 5;
  private int _spansU { get; set; } = 1;
  private int _spansV { get; set; } = 1;
  private int _refinements { get; set; } = 5;
  private bool _canSelect { get; set; } = true;
  private bool _preview { get; set; } = true;
  private RhinoVariationalDomain _domain { get; set; } = RhinoVariationalDomain.Molded;

  /// <summary>
  /// Completes the G2 pair; CreateResult sets it directly after a successful build.
  /// </summary>
  private bool g2hasvalue = false;
  /// <summary>
  /// One-shot rebuild timer; while it is non-null a rebuild is pending, and no second timer is
  /// created.
  /// </summary>
  private System.Threading.Timer _timer = null;
  /// <summary>
  /// Snapshot of Command.InCommand taken when the timer is scheduled; the timer callback polls
  /// until it turns false.
  /// </summary>
  private bool _inCommand = false;
  /// <summary>
  /// Constraints whose objects were deleted, kept so an add or undelete of the same object id can
  /// restore them.
  /// </summary>
  private HashSet<ObjRefContinuity> _deletedConstraints = new HashSet<ObjRefContinuity>();

  /// <summary>
  /// Display names per domain; SelectedDomainString maps a display name back to its key by
  /// searching these values.
  /// </summary>
  private IDictionary<RhinoVariationalDomain, string> _domainChoiceNames = new Dictionary<RhinoVariationalDomain, string>
  {
    { RhinoVariationalDomain.Projected, LOC.STR("Projected") },
    { RhinoVariationalDomain.Molded, LOC.STR("Molded") },
    { RhinoVariationalDomain.Untrimmed, LOC.STR("Untrimmed") }
  };

  /// <summary>
  /// Starts with every enum value; AnalyzeSelectedBoundaryCurves later narrows it to two or three
  /// choices.
  /// </summary>
  private IList<object> domainChoices = new List<object>(Enum.GetValues(typeof(RhinoVariationalDomain)).Cast<object>());

  internal Surface m_inputSurface = null;
  /// <summary>
  /// Ordered set whose comparer matches on document serial, ObjRef serial, object id and component
  /// index, so continuity plays no part and the same edge cannot be added twice.
  /// </summary>
  internal readonly TrulyObservableOrderedSet<ObjRefContinuity> m_constraints = new TrulyObservableOrderedSet<ObjRefContinuity>(ObjRefContinuityComparer.Default);
  /// <summary>
  /// Guards CreateResult against being entered again while a build is running.
  /// </summary>
  private bool _busy = false;

  /// <summary>
  /// Property names that start a patch rebuild in RaisePropertyChanged; every name but Preview also
  /// clears Patch first.
  /// </summary>
  private string[] m_props = new string[]
  {
    "Refinements", "Stretch", "Bend", "ROCBend", "UVRotation", "Domain", "DegreeU", "DegreeV",
    "SpansU", "SpansV", "Tol", "ATol", "ITol", "Preview"
  };

  /// <summary>
  /// Each assignment passes through RaisePropertyChanged and schedules a rebuild, which does
  /// nothing yet because CreateResult returns null with no constraints. With an absolute tolerance
  /// of 0.001, ITol becomes 0.01.
  /// </summary>
  public FillSrfViewModel(RhinoDoc doc) : base(doc)
  {
    Tol = doc.ModelAbsoluteTolerance;
    ATol = doc.ModelAngleToleranceDegrees;
    ITol = 10.0 * doc.ModelAbsoluteTolerance;
    // These are static events, so this instance stays subscribed and reachable until Dispose
    // removes the handlers.
    RhinoDoc.DeleteRhinoObject += OnDeleteRhinoObject;
    RhinoDoc.AddRhinoObject += OnAddRhinoObject;
    RhinoDoc.UndeleteRhinoObject += OnAddRhinoObject;
    m_constraints.CollectionChanged += OnConstraintsCollectionChanged;
  }

  /// <summary>
  /// Any add, remove or clear drops the current patch. A timer with due time 1 ms and period -1
  /// fires once on a pool thread, so the rebuild runs after the change has finished rather than
  /// inside it.
  /// </summary>
  private void OnConstraintsCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
  {
    Patch = null;
    if (_timer == null)
    {
      _inCommand = Command.InCommand();
      _timer = new System.Threading.Timer(OnTimerElapsed, null, 1, -1);
    }
    RaisePropertyChanged("Zebra");
  }

  /// <summary>
  /// Runs on a thread-pool thread. Until _timer is cleared at the end, further changes start no new
  /// timer. The rebuild itself reads the settings at the moment it runs on the UI thread.
  /// </summary>
  private void OnTimerElapsed(object state)
  {
    _timer.Dispose();
    if (Preview)
    {
      // Polls every millisecond so a selection or other command in progress can finish before the
      // patch is computed.
      while (_inCommand)
      {
        Thread.Sleep(1);
        _inCommand = Command.InCommand();
      }
      RhinoApp.InvokeOnUiThread(new Action(() =>
      {
        Patch = CreateResult();
        RaisePropertyChanged("HasConstraints");
        // The redraw is deferred to the next idle so it happens after the new Patch has been set
        // and observers have been notified.
        RhinoApp.Idle += OnRhinoIdle;
      }));
    }
    _timer = null;
  }

  private void OnRhinoIdle(object sender, EventArgs args)
  {
    // Unsubscribes first so the handler redraws only once per rebuild.
    RhinoApp.Idle -= OnRhinoIdle;
    Document?.Views.Redraw();
  }

  public void Dispose()
  {
    // Clears constraints and the input surface without raising Preview, so no rebuild is scheduled
    // while the instance is being torn down.
    Reset();
    RhinoDoc.DeleteRhinoObject -= OnDeleteRhinoObject;
    RhinoDoc.AddRhinoObject -= OnAddRhinoObject;
    RhinoDoc.UndeleteRhinoObject -= OnAddRhinoObject;
  }

  /// <summary>
  /// Restores constraints parked by OnDeleteRhinoObject for the same object id, as fresh copies
  /// whose ObjRef is rebuilt against the document. The Where/Select query is lazy, so AddRange has
  /// to consume it before RemoveWhere empties the matches.
  /// </summary>
  private void OnAddRhinoObject(object sender, RhinoObjectEventArgs e)
  {
    m_constraints.AddRange(_deletedConstraints
      .Where(o => o.ObjRef.ObjectId == e.ObjectId)
      .Select(o => o.DuplicateRefresh()));
    _deletedConstraints.RemoveWhere(o => o.ObjRef.ObjectId == e.ObjectId);
  }

  private void OnDeleteRhinoObject(object sender, RhinoObjectEventArgs e)
  {
    // Matches are copied to a list first because removing from m_constraints while enumerating its
    // Where query would change the collection under the enumeration.
    var removed = new List<ObjRefContinuity>();
    foreach (var item in m_constraints.Where(o => o.ObjRef.ObjectId == e.ObjectId))
    {
      // Disables the row's button and parks the item so an undelete can bring it back.
      item.GButton.Enabled = false;
      _deletedConstraints.Add(item);
      removed.Add(item);
    }
    m_constraints.RemoveRange(removed);
  }

  public bool CanSelect
  {
    get => _canSelect;
    // The setter raises the change even when the value is the same, so bound controls always
    // refresh.
    set
    {
      if (_canSelect != value) _canSelect = value;
      RaisePropertyChanged("CanSelect");
    }
  }

  /// <summary>
  /// Positional tolerance, clamped to [1e-7, 1]; for example 0 becomes 1e-7. It also sets CTol, and
  /// it closes loops in AnalyzeSelectedBoundaryCurves.
  /// </summary>
  [RhinoNumber(1, MinValue = RhinoMath.ZeroTolerance, NameProperty = "TolName", PromptProperty = "TolPrompt")]
  public double Tol
  {
    get => _tol;
    set
    {
      if (_tol != value)
      {
        _tol = RhinoMath.Clamp(value, 1e-07, 1.0);
        RaisePropertyChanged("Tol");
      }
    }
  }

  public string TolName => LOC.STR("Tolerance");

  public string TolPrompt => LOC.STR("Postional tolerance:");

  /// <summary>
  /// Angle tolerance in degrees, clamped to [0.1, 180]; CreateResult converts it to radians.
  /// </summary>
  [RhinoNumber(2, MinValue = 0.0, MaxValue = 180.0, NameProperty = "ATolName", PromptProperty = "ATolPrompt")]
  public double ATol
  {
    get => _atol;
    set
    {
      if (_atol != value)
      {
        _atol = RhinoMath.Clamp(value, 0.1, 180.0);
        RaisePropertyChanged("ATol");
      }
    }
  }

  public string ATolName => LOC.STR("AngleTolerance");

  public string ATolPrompt => LOC.STR("Set angle tolerance in degrees:");

  /// <summary>
  /// Clamped to [1e-7, 1] and passed as the last tolerance argument of CreateVariationalPatch.
  /// </summary>
  [RhinoNumber(3, MinValue = 1e-07, MaxValue = 1.0, NameProperty = "ITolName", PromptProperty = "ITolPrompt")]
  public double ITol
  {
    get => _itol;
    set
    {
      if (_itol != value)
      {
        _itol = RhinoMath.Clamp(value, 1e-07, 1.0);
        RaisePropertyChanged("ITol");
      }
    }
  }

  public string ITolName => LOC.STR("InternalTolerance");

  public string ITolPrompt => LOC.STR("Set internal tolerance:");

  /// <summary>
  /// Derived, not stored: with Tol 0.001 it is 0.007. ReplayHistoryRecord reads the saved value
  /// only to advance the index.
  /// </summary>
  public double CTol => 7.0 * Tol;

  /// <summary>
  /// Bend and ROCBend are kept complementary: setting Bend to 0.3 sets ROCBend to 0.7. Storing
  /// _bend before assigning ROCBend lets the nested Bend call from ROCBend's setter compare against
  /// the new value and stop.
  /// </summary>
  [RhinoNumber(11, MinValue = 0.0, MaxValue = 1.0, NameProperty = "BendName", PromptProperty = "BendPrompt")]
  public double Bend
  {
    get => _bend;
    set
    {
      if (_bend != value)
      {
        if (value < 0.0) value = 0.0;
        if (value > 1.0) value = 1.0;
        _bend = value;
        ROCBend = 1.0 - value;
        RaisePropertyChanged("Bend");
      }
    }
  }

  public string BendName => LOC.STR("Bending");

  public string BendPrompt => LOC.STR("Set the bending fraction:");

  [RhinoNumber(12, MinValue = 0.0, MaxValue = 1.0, NameProperty = "ROCBendName", PromptProperty = "ROCBendPrompt")]
  public double ROCBend
  {
    get => _rocbend;
    set
    {
      // Mirror of Bend: the clamped value is stored first, then Bend is set to its complement,
      // which writes ROCBend back only if the complement differs.
      if (value != _rocbend)
      {
        if (value < 0.0) value = 0.0;
        if (value > 1.0) value = 1.0;
        _rocbend = value;
        Bend = 1.0 - value;
        RaisePropertyChanged("ROCBend");
      }
    }
  }

  public string ROCBendName => LOC.STR("RocBending");

  public string ROCBendPrompt => LOC.STR("Set the rate of change bending fraction:");

  /// <summary>
  /// Degrees in [0, 90]; CreateResult converts the value to radians for the surface settings.
  /// </summary>
  [RhinoNumber(13, MinValue = 0.0, MaxValue = 90.0, NameProperty = "UVRotationName", PromptProperty = "UVRotationPrompt")]
  public double UVRotation
  {
    get => _uvRotation;
    set
    {
      if (value != _uvRotation)
      {
        value = RhinoMath.Clamp(value, 0.0, 90.0);
        _uvRotation = value;
        RaisePropertyChanged("UVRotation");
      }
    }
  }

  public string UVRotationName => LOC.STR("UVRotation");

  public string UVRotationPrompt => LOC.STR("Set the UV rotation angle [deg]");

  [RhinoNumber(10, MinValue = 0.0, MaxValue = 1.0, NameProperty = "StretchName", PromptProperty = "StretchPrompt")]
  public double Stretch
  {
    get => _stretch;
    set
    {
      if (value != _stretch)
      {
        if (value < 0.0) value = 0.0;
        if (value > 1.0) value = 1.0;
        _stretch = value;
        RaisePropertyChanged("Stretch");
      }
    }
  }

  public string StretchName => LOC.STR("Stretching");

  public string StretchPrompt => LOC.STR("Set the strectching fraction:");

  /// <summary>
  /// Clamped to 3..11, which matches the attribute's range.
  /// </summary>
  [RhinoInteger(20, MaxValue = 11, MinValue = 3, NameProperty = "DegreeUName", PromptProperty = "DegreeUPrompt")]
  public int DegreeU
  {
    get => _degreeU;
    set
    {
      if (_degreeU != value)
      {
        if (value < 3) value = 3;
        if (value > 11) value = 11;
        _degreeU = value;
        RaisePropertyChanged("DegreeU");
      }
    }
  }

  /// <summary>
  /// Sets both directions through their backing fields, so the per-direction setters are bypassed.
  /// It raises DegreeU and DegreeV, and those names trigger the rebuild because they are in
  /// m_props, while "Degree" is not. This value is not written to history.
  /// </summary>
  public int Degree
  {
    get => _degree;
    set
    {
      if (_degree != value)
      {
        if (value < 3) value = 3;
        if (value > 11) value = 11;
        _degree = value;
        _degreeU = value;
        _degreeV = value;
        RaisePropertyChanged("Degree");
        RaisePropertyChanged("DegreeU");
        RaisePropertyChanged("DegreeV");
      }
    }
  }

  public string DegreeUName => LOC.STR("DegreeU");

  public string DegreeUPrompt => LOC.STR("Set the degree in U-direction:");

  [RhinoInteger(21, MaxValue = 11, MinValue = 3, NameProperty = "DegreeVName", PromptProperty = "DegreeVPrompt")]
  public int DegreeV
  {
    get => _degreeV;
    set
    {
      if (_degreeV != value)
      {
        if (value < 3) value = 3;
        if (value > 11) value = 11;
        _degreeV = value;
        RaisePropertyChanged("DegreeV");
      }
    }
  }

  public string DegreeVName => LOC.STR("DegreeV");

  public string DegreeVPrompt => LOC.STR("Set the degree in V-direction:");

  /// <summary>
  /// Clamped to 1..30, even though the attribute gives only a minimum.
  /// </summary>
  [RhinoInteger(22, MinValue = 1, NameProperty = "SpansUName", PromptProperty = "SpansUPrompt")]
  public int SpansU
  {
    get => _spansU;
    set
    {
      if (_spansU != value)
      {
        if (value < 1) value = 1;
        if (value > 30) value = 30;
        _spansU = value;
        RaisePropertyChanged("SpansU");
      }
    }
  }

  public string SpansUName => LOC.STR("SpansU");

  public string SpansUPrompt => LOC.STR("Set the inital number of spans in U-direction");

  [RhinoInteger(23, MinValue = 1, NameProperty = "SpansVName", PromptProperty = "SpansVPrompt")]
  public int SpansV
  {
    get => _spansV;
    set
    {
      if (_spansV != value)
      {
        if (value < 1) value = 1;
        if (value > 30) value = 30;
        _spansV = value;
        RaisePropertyChanged("SpansV");
      }
    }
  }

  public string SpansVName => LOC.STR("SpansV");

  public string SpansVPrompt => LOC.STR("Set the inital number of spans in V-direction");

  /// <summary>
  /// Clamped to 0..10 and passed as the maximum refinement count.
  /// </summary>
  [RhinoInteger(30, MinValue = 0, MaxValue = 10, NameProperty = "RefinementsName", PromptProperty = "RefinementsPrompt")]
  public int Refinements
  {
    get => _refinements;
    set
    {
      if (_refinements != value)
      {
        _refinements = RhinoMath.Clamp(value, 0, 10);
        RaisePropertyChanged("Refinements");
      }
    }
  }

  public string RefinementsName => LOC.STR("MaxRefinements");

  public string RefinementsPrompt => LOC.STR("Set the maximum number of refinements");

  [RhinoEnum(40, typeof(RhinoVariationalDomain), NameProperty = "DomainName", ChoicesProperty = "DomainChoices", ChoicesNamesPropety = "DomainChoiceNames")]
  public RhinoVariationalDomain Domain
  {
    get => _domain;
    set
    {
      if (_domain != value)
      {
        _domain = value;
        RaisePropertyChanged("Domain");
        // Raises both names so a combo box bound to the display string stays in step with the
        // enum.
        RaisePropertyChanged("SelectedDomainString");
      }
    }
  }

  public string SelectedDomainString
  {
    get
    {
      // Looks up the display name for the current domain in _domainChoiceNames.
      return _domainChoiceNames[Domain];
    }
    set
    {
      // A string that matches no display name leaves _domain unchanged, but both notifications are
      // still raised. The "Domain" notification is what schedules the rebuild.
      foreach (var pair in _domainChoiceNames)
      {
        if (value == pair.Value)
        {
          _domain = pair.Key;
        }
      }
      RaisePropertyChanged("SelectedDomainString");
      RaisePropertyChanged("Domain");
    }
  }

  public string DomainName => LOC.STR("Domain");

  public IList<object> DomainChoices
  {
    get
    {
      return domainChoices;
    }
    set
    {
      domainChoices = value;
      // Also raises DomainChoiceNames, because that list is computed from these choices.
      RaisePropertyChanged("DomainChoices");
      RaisePropertyChanged("DomainChoiceNames");
    }
  }

  public IList<string> DomainChoiceNames
  {
    get
    {
      // Names come out in choice order, and entries that are not a domain or have no name are
      // skipped. Indexes line up with DomainChoices only when every choice has a name.
      IList<object> choices = DomainChoices;
      var names = new List<string>(choices.Count);
      for (int i = 0; i < choices.Count; i++)
      {
        if (choices[i] is RhinoVariationalDomain domain)
        {
          if (_domainChoiceNames.TryGetValue(domain, out string name))
          {
            names.Add(name);
          }
        }
      }
      return names;
    }
  }

  [RhinoToggle(50, NameProperty = "PreviewName")]
  public bool Preview
  {
    get => _preview;
    set
    {
      // Redraws only on an actual change, but always raises. Because "Preview" is in m_props and
      // does not clear Patch, raising it starts a rebuild only when no patch exists; several
      // methods raise it for that reason alone.
      if (_preview != value)
      {
        _preview = value;
        Document?.Views.Redraw();
      }
      RaisePropertyChanged("Preview");
    }
  }

  public string PreviewName => LOC.STR("Preview");

  internal IEnumerable<ObjRefContinuity> AllConstraints => m_constraints;

  internal IEnumerable<ObjRefContinuity> CurveConstraints => m_constraints.Where(c => c.Type == ObjectType.Curve);

  internal IEnumerable<ObjRefContinuity> PointConstraints => m_constraints.Where(c => c.Type == ObjectType.Point);

  /// <summary>
  /// Points are created with Internal continuity, so this set holds internal points as well as
  /// internal curves.
  /// </summary>
  internal IEnumerable<ObjRefContinuity> InternalConstraints => m_constraints.Where(c => c.Continuity == FillSrfContinuity.Internal);

  /// <summary>
  /// Intersect works here because both filters yield the same instances from m_constraints.
  /// </summary>
  internal IEnumerable<ObjRefContinuity> InternalCurveConstraints => InternalConstraints.Intersect(CurveConstraints);

  /// <summary>
  /// Every non-Internal item counts as boundary, whether it is an edge or a free curve.
  /// </summary>
  internal IEnumerable<ObjRefContinuity> BoundaryCurveConstraints => m_constraints.Where(c => c.Continuity != FillSrfContinuity.Internal);

  /// <summary>
  /// Raised after each preview rebuild so bound controls can enable or disable.
  /// </summary>
  public bool HasConstraints => m_constraints.Count > 0;

  /// <summary>
  /// Reports whether any constraint object currently shows zebra stripes. When one does and
  /// turnOnOthers is set, zebra is switched on for every constraint object, and the mode is
  /// returned through zebra either way.
  /// </summary>
  public bool Zebra(bool turnOnOthers, out VisualAnalysisMode zebra)
  {
    Guid zebraId = VisualAnalysisMode.RhinoZebraStripeAnalysisModeId;
    VisualAnalysisMode zebraMode = VisualAnalysisMode.Find(zebraId);
    bool anyOn = AllConstraints.Any(o =>
      Document?.Objects.Find(o.ObjRef.ObjectId)?.InVisualAnalysisMode(zebraMode) ?? false);
    if (anyOn & turnOnOthers)
    {
      foreach (var item in AllConstraints)
      {
        Document?.Objects.Find(item.ObjRef.ObjectId)?.EnableVisualAnalysisMode(zebraMode, true);
      }
    }
    zebra = zebraMode;
    return anyOn;
  }

  /// <summary>
  /// Returns Point3d.Unset for anything that is not a point object.
  /// </summary>
  public static Point3d GetPointLocation(GeometryBase geometry)
  {
    Point3d location = Point3d.Unset;
    if (geometry is Rhino.Geometry.Point point)
      location = point.Location;
    return location;
  }

  /// <summary>
  /// Sets the domain from the shape of the input. It fits a plane through sample points by
  /// principal axes, and picks Projected when the constraints are nearly flat in that plane. A
  /// single closed loop of four boundary curves offers Untrimmed and selects it. Otherwise only
  /// Projected and Molded are offered.
  /// </summary>
  private void AnalyzeSelectedBoundaryCurves()
  {
    List<ObjRefContinuity> curves = CurveConstraints.ToList();
    if (curves.Count == 0) return;

    var samples = new Point3dList(curves.Count * 5);
    // Five samples per curve at fixed fractions of its domain; together with the point locations
    // they feed the covariance.
    double[] normalizedParameters = new double[] { 0.0, 0.2, 0.4, 0.8, 1.0 };
    foreach (var item in curves)
    {
      if (item.Type != ObjectType.Curve)
        continue;
      Curve curve = item.ObjRef.Curve();
      foreach (double normalized in normalizedParameters)
      {
        // Maps the fraction onto the curve's domain; for a domain of [2, 6], 0.4 gives t = 3.6.
        double t = curve.Domain.ParameterAt(normalized);
        samples.Add(curve.PointAt(t));
      }
    }
    samples.AddRange(PointConstraints.Select(c => c.ObjRef.Point().Location));

    if (samples.Count > 0)
    {
      // Only the upper-left 3×3 of the transform is used, as a covariance matrix.
      Transform covariance = Transform.ZeroTransformation;
      Point3d centroid = new Point3d(0.0, 0.0, 0.0);
      foreach (Point3d pt in samples)
      {
        centroid += pt;
      }
      centroid /= (double)samples.Count;

      foreach (Point3d pt in samples)
      {
        Vector3d offset = pt - centroid;
        for (int row = 0; row < 3; row++)
        {
          for (int col = 0; col < 3; col++)
          {
            // Accumulates the outer product of each centered offset.
            covariance[row, col] = covariance[row, col] + offset[row] * offset[col];
          }
        }
      }
      for (int row = 0; row < 3; row++)
      {
        for (int col = 0; col < 3; col++)
        {
          // Dividing by the sample count gives the population covariance; eigenvectors are
          // unaffected by the scale.
          covariance[row, col] = covariance[row, col] / samples.Count;
        }
      }

      Transform eigenVectors = default;
      Vector3d eigenValues = default;
      if (covariance.DecomposeSymmetric(ref eigenVectors, ref eigenValues))
      {
        var axes = new Vector3d[3];
        for (int i = 0; i < 3; i++)
        {
          // Eigenvectors are read from the columns of the decomposition.
          axes[i] = new Vector3d(eigenVectors[0, i], eigenVectors[1, i], eigenVectors[2, i]);
        }

        Vector3d primaryAxis = Vector3d.Unset;
        Vector3d secondaryAxis = Vector3d.Unset;
        double largest = 0.0;
        int primaryIndex = -1;
        // Primary axis: the eigenvector with the largest positive eigenvalue. The second loop then
        // takes the largest among the other two.
        for (int i = 0; i < 3; i++)
        {
          double value = eigenValues[i];
          if (value > largest)
          {
            primaryIndex = i;
            largest = value;
            primaryAxis = axes[i];
          }
        }
        largest = 0.0;
        for (int i = 0; i < 3; i++)
        {
          if (i == primaryIndex)
            continue;
          double value = eigenValues[i];
          if (value > largest)
          {
            largest = value;
            secondaryAxis = axes[i];
          }
        }

        // Plane through the centroid spanned by the two main directions, so its normal follows the
        // direction of least spread.
        var plane = new Plane(centroid, primaryAxis, secondaryAxis);
        BoundingBox box = BoundingBox.Empty;
        foreach (var item in CurveConstraints)
        {
          // Curve boxes are taken in plane coordinates, and points are remapped to the same space,
          // so the box extents are measured along the plane axes.
          box.Union(item.ObjRef.Curve().GetBoundingBox(plane));
        }
        foreach (var item in PointConstraints)
        {
          Point3d location = item.ObjRef.Point().Location;
          plane.RemapToPlaneSpace(location, out Point3d planePoint);
          box.Union(planePoint);
        }

        Vector3d diagonal = box.Diagonal;
        double[] extents = new double[] { diagonal.X, diagonal.Y, diagonal.Z };
        double smallest = extents.Min();
        double biggest = extents.Max();
        // Nearly flat test: with extents 10, 8 and 0.3, 0.3 is below 0.05 × 10 = 0.5, so Projected
        // is chosen.
        if (smallest < 0.05 * biggest)
        {
          Domain = RhinoVariationalDomain.Projected;
        }
      }
    }

    // Untrimmed is offered only for exactly four boundary items and no internal constraints at
    // all.
    if (BoundaryCurveConstraints.Count() == 4 && InternalConstraints.Count() == 0)
    {
      IList<Curve> boundary = BoundaryCurveConstraints.Select(o => o.ObjRef.Curve()).ToList();
      IList<IList<Curve.SortedSegment>> loops = default;
      // Sorts the curves into connected loops within Tol; exactly one loop made of all four
      // segments is required.
      if (Curve.SortCurves(boundary, Tol, ref loops))
      {
        if (loops.Count == 1)
        {
          IList<Curve.SortedSegment> loop = loops[0];
          if (loop.Count == 4)
          {
            Curve first = boundary[loop[0].CurveId];
            Curve last = boundary[loop[3].CurveId];
            // Respects each segment's reversal so the loop's real start and end are compared; a
            // gap under Tol counts as closed.
            Point3d loopStart = loop[0].Reversed ? first.PointAtEnd : first.PointAtStart;
            Point3d loopEnd = loop[3].Reversed ? last.PointAtStart : last.PointAtEnd;
            if (loopStart.DistanceTo(loopEnd) < Tol)
            {
              DomainChoices = new object[] { RhinoVariationalDomain.Projected, RhinoVariationalDomain.Molded, RhinoVariationalDomain.Untrimmed };
              Domain = RhinoVariationalDomain.Untrimmed;
              return;
            }
          }
        }
      }
    }

    // In any other case Untrimmed is removed from the choices, and a selected Untrimmed falls back
    // to Molded.
    DomainChoices = new object[] { RhinoVariationalDomain.Projected, RhinoVariationalDomain.Molded };
    if (Domain == RhinoVariationalDomain.Untrimmed)
    {
      Domain = RhinoVariationalDomain.Molded;
    }
  }

  public Result AddInputSurface(RunMode mode = RunMode.Interactive)
  {
    try
    {
      // Disables selection controls while picking. The finally block restores them even when
      // picking is cancelled or throws.
      CanSelect = false;
      Result result = RhinoGet.GetOneObject(LOC.STR("Select starting surface"), false, ObjectType.Surface, out ObjRef objRef);
      if (result != Result.Success) return result;
      Patch = null;
      // Keeps a NURBS copy as the starting surface; ClearInputSurface disposes it. The value is
      // null when the object yields no surface.
      m_inputSurface = objRef.Surface()?.ToNurbsSurface();
      // Raising Preview while Patch is null schedules a rebuild that uses the new surface.
      RaisePropertyChanged("Preview");
      return result;
    }
    finally
    {
      CanSelect = true;
    }
  }

  public Result AddConstraints(RunMode mode = RunMode.Interactive)
  {
    // Preview is saved here and restored in the finally block. Restoring it raises Preview, which
    // schedules the rebuild for the new selection.
    CanSelect = false;
    Patch = null;
    bool preview = Preview;
    bool success = false;
    // Suppresses per-item collection notifications while the selection command edits
    // m_constraints, so one pick does not trigger a rebuild for every added item.
    using (new Rhino.Notifications.SuspendCollectionChangedNotifications<ObjRefContinuity>(m_constraints, true))
    {
      try
      {
        // The selection command works on this singleton's ViewModel and Collection, so both are
        // set before running it, and ViewModel is cleared afterward.
        FillSrfSelectCommand.Instance.ViewModel = this;
        FillSrfSelectCommand.Instance.Prompt = LOC.STR("Select boundary edges and curves, press Enter when done");
        FillSrfSelectCommand.Instance.Collection = m_constraints;
        uint docSerialNumber = Document.RuntimeSerialNumber;
        UnsafeNativeMethods.RHC_EnableMruCommandList(docSerialNumber, false);
        // In scripted mode the command runs as "_-" plus its name; interactively it runs as "_"
        // plus its name.
        string dash = mode == RunMode.Scripted ? "-" : string.Empty;
        success = RhinoApp.RunScript(docSerialNumber, "_" + dash + FillSrfSelectCommand.Instance.EnglishName, null, false);
        UnsafeNativeMethods.RHC_EnableMruCommandList(docSerialNumber, true);
        FillSrfSelectCommand.Instance.ViewModel = null;
        // Runs after selection so the domain choices reflect the final constraint set.
        AnalyzeSelectedBoundaryCurves();
      }
      finally
      {
        Document.Views.RedrawEnabled = true;
        Preview = preview;
        CanSelect = true;
      }
    }
    return success ? Result.Success : Result.Failure;
  }

  /// <summary>
  /// Maps the UI continuity to the geometry enum; Internal maps to None, and any value outside the
  /// four cases throws.
  /// </summary>
  private Continuity Get(FillSrfContinuity continuity)
  {
    switch (continuity)
    {
      case FillSrfContinuity.Internal:
        return Continuity.None;
      case FillSrfContinuity.G0:
        return Continuity.C0_continuous;
      case FillSrfContinuity.G1:
        return Continuity.G1_continuous;
      case FillSrfContinuity.G2:
        return Continuity.G2_continuous;
      default:
        throw new ArgumentOutOfRangeException(nameof(continuity));
    }
  }

  /// <summary>
  /// Builds the patch synchronously from the current constraints and settings. It returns null
  /// while already busy, with no constraints, on cancel or on a failed build. On success it stores
  /// the warning and error text and publishes which continuity flags apply.
  /// </summary>
  private Brep CreateResult()
  {
    if (_busy || m_constraints.Count == 0)
      return null;

    _busy = true;
    Brep result = null;
    try
    {
      var constraints = new List<Brep.CurveConstraint>();
      var internalConstraints = new List<Brep.CurveConstraint>();
      var pointConstraints = new List<Brep.PointConstraint>();
      // Stays empty; it is passed only to fill the parameter list.
      var normalConstraints = new List<Brep.NormalConstraint>();

      foreach (var item in BoundaryCurveConstraints)
      {
        GeometryBase geometry = item.ObjRef.Geometry();
        if (geometry is BrepEdge edge)
        {
          // Only brep edges carry a continuity; a free boundary curve becomes a plain curve
          // constraint.
          constraints.Add(new Brep.EdgeConstraint(edge, Get(item.Continuity)));
        }
        else if (geometry is Curve curve)
        {
          constraints.Add(new Brep.CurveConstraint(curve));
        }
      }

      foreach (var item in InternalCurveConstraints)
      {
        Curve curve = item.ObjRef?.Curve();
        if (curve != null)
          internalConstraints.Add(new Brep.CurveConstraint(curve));
      }

      foreach (var item in PointConstraints)
      {
        Rhino.Geometry.Point point = item.ObjRef?.Point();
        if (point != null)
          pointConstraints.Add(new Brep.PointConstraint(point.Location));
      }

      var surfaceSettings = new Brep.SurfaceSettings
      {
        Bending = Bend,
        Stretching = Stretch,
        RocBending = ROCBend,
        DegreeU = DegreeU,
        DegreeV = DegreeV,
        SpanCountU = SpansU,
        SpanCountV = SpansV,
        Domain = Domain,
        UVRotation = RhinoMath.ToRadians(UVRotation),
        MaxRefinements = Refinements,
        InitialSurface = m_inputSurface
      };

      // Clears the previous messages and flags before the build so stale results never show next
      // to a new patch.
      Error = Warning = string.Empty;
      G2 = null;
      G1 = null;
      G0 = null;
      G0Internal = null;

      string warning = null;
      string error = null;
      var getCancel = new GetCancel();
      getCancel.SetCommandPrompt(LOC.STR("Generating surface..."));
      getCancel.ProgressReporting = true;
      getCancel.ProgressMessage = LOC.STR("Generating surface...");

      // The native call writes the achieved continuity into the ref fields. It runs on a worker
      // task so getCancel.Wait can report progress and honour Escape through the shared token.
      Task<Brep> task = Task.Run(() => Brep.CreateVariationalPatch(
        constraints, internalConstraints, pointConstraints, normalConstraints, surfaceSettings,
        Tol, RhinoMath.ToRadians(ATol), CTol, ITol, getCancel.Token, getCancel.Progress,
        ref g0Internal, ref g0, ref g1, ref g2, ref warning, ref error), getCancel.Token);

      Result waitResult = getCancel.Wait(task, Document);
      // The && keeps task.Result from being read after a cancel.
      if (waitResult != Result.Cancel && task.Result != null)
      {
        result = task.Result;
        Warning = warning;
        Error = error;
        g0InternalHasValue = internalConstraints.Count > 0;
        // A flag gets a value only when some constraint requests at least that level, using the
        // enum's ordering. With one G1 edge and one Internal curve, G0 and G1 are set while G2
        // stays null.
        g0hasvalue = AllConstraints.Any(c => c.Continuity >= FillSrfContinuity.G0);
        g1hasvalue = AllConstraints.Any(c => c.Continuity >= FillSrfContinuity.G1);
        g2hasvalue = AllConstraints.Any(c => c.Continuity >= FillSrfContinuity.G2);
        RaisePropertyChanged("G0Internal");
        RaisePropertyChanged("G0");
        RaisePropertyChanged("G1");
        RaisePropertyChanged("G2");
      }
    }
    finally
    {
      _busy = false;
    }
    return result;
  }

  /// <summary>
  /// Central rebuild trigger. Setting Stretch, for example, clears Patch and, if no timer is
  /// pending, starts the one-shot timer. Clearing Patch raises "Patch", which is not in m_props, so
  /// the recursion stops there.
  /// </summary>
  protected override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
  {
    if (m_props.Contains(propertyName))
    {
      if (propertyName != "Preview") Patch = null;
      if (_timer == null && Patch == null)
      {
        _inCommand = Command.InCommand();
        _timer = new System.Threading.Timer(OnTimerElapsed, null, 1, -1);
      }
    }
    base.RaisePropertyChanged(propertyName);
  }

  internal void Reset()
  {
    ClearConstraints(false);
    ClearInputSurface(false);
  }

  /// <summary>
  /// Counts every constraint: curves, edges and points.
  /// </summary>
  internal int GetObjectCount()
  {
    return AllConstraints.Count();
  }

  internal void ClearInputSurface(bool raisePropertyChanged = true)
  {
    // Disposes the NURBS copy made by AddInputSurface.
    m_inputSurface?.Dispose();
    m_inputSurface = null;
    Patch = null;
    if (raisePropertyChanged)
    {
      RaisePropertyChanged("Preview");
    }
    Document.Views.Redraw();
  }

  internal void ClearConstraints(bool raisePropertyChanged = true)
  {
    // Disables each row's button before removal. Clear raises a collection change that schedules a
    // rebuild, and that rebuild returns null because no constraints remain.
    foreach (var item in m_constraints)
      item.GButton.Enabled = false;
    m_constraints.Clear();
    Patch = null;
    if (raisePropertyChanged)
    {
      RaisePropertyChanged("Preview");
    }
    Document.Views.Redraw();
  }

  internal bool SelectCurves()
  {
    return AddConstraints(RunMode.Interactive) == Result.Success;
  }

  internal bool SelectInputSurface()
  {
    return AddInputSurface(RunMode.Interactive) == Result.Success;
  }

  public Brep Patch
  {
    get => m_patch;
    set
    {
      m_patch = value;
      // A null patch resets all four flags so no result is reported without a surface.
      if (m_patch == null)
      {
        G2 = null;
        G1 = null;
        G0 = null;
        G0Internal = null;
      }
      RaisePropertyChanged("Patch");
    }
  }

  public string Warning
  {
    get => m_warning;
    private set
    {
      m_warning = value;
      RaisePropertyChanged("Warning");
    }
  }

  public string Error
  {
    get => m_error;
    private set
    {
      m_error = value;
      RaisePropertyChanged("Error");
    }
  }

  /// <summary>
  /// Layout: index 0 holds the constraint count, then one ObjRef and continuity pair per
  /// constraint, then 14 settings in fixed order. With 3 constraints the pairs use 1–6, Tol is at 7
  /// and UVRotation at 20. ReplayHistoryRecord must read exactly this order.
  /// </summary>
  internal bool RecordHistoryRecord(HistoryRecord hr)
  {
    int index = 0;
    hr.SetInt(index++, m_constraints.Count);
    foreach (var item in m_constraints)
    {
      hr.SetObjRef(index++, item.ObjRef);
      hr.SetInt(index++, (int)item.Continuity);
    }
    hr.SetDouble(index++, Tol);
    hr.SetDouble(index++, ATol);
    hr.SetDouble(index++, CTol);
    hr.SetDouble(index++, ITol);
    hr.SetInt(index++, DegreeU);
    hr.SetInt(index++, DegreeV);
    hr.SetInt(index++, SpansU);
    hr.SetInt(index++, SpansV);
    hr.SetInt(index++, (int)Domain);
    hr.SetInt(index++, Refinements);
    hr.SetDouble(index++, Stretch);
    hr.SetDouble(index++, Bend);
    hr.SetDouble(index++, ROCBend);
    hr.SetDouble(index++, UVRotation);
    return true;
  }

  /// <summary>
  /// Reads the layout written by RecordHistoryRecord and returns false at the first missing value.
  /// Settings go straight to backing fields, skipping clamping and property notifications. The
  /// patch is then rebuilt synchronously and replaces the first history result.
  /// </summary>
  internal bool ReplayHistoryRecord(ReplayHistoryData hr)
  {
    int index = 0;
    if (!hr.TryGetInt(index++, out int count)) return false;

    for (int i = 0; i < count; i++)
    {
      ObjRef objRef = hr.GetRhinoObjRef(index++);
      if (!hr.TryGetInt(index++, out int continuity)) return false;
      // Only curve and point geometry is accepted as a constraint.
      ObjectType type = objRef.Geometry().ObjectType;
      if (type != ObjectType.Point && type != ObjectType.Curve) return false;
      // Adding here still raises the collection change and so schedules a preview rebuild.
      m_constraints.Add(ObjRefContinuity.Item(objRef, type, (FillSrfContinuity)continuity));
    }

    if (!hr.TryGetDouble(index++, out double tol)) return false;
    _tol = tol;
    if (!hr.TryGetDouble(index++, out double atol)) return false;
    _atol = atol;
    if (!hr.TryGetDouble(index++, out double ctol)) return false;
    if (!hr.TryGetDouble(index++, out double itol)) return false;
    _itol = itol;
    if (!hr.TryGetInt(index++, out int degreeU)) return false;
    _degreeU = degreeU;
    if (!hr.TryGetInt(index++, out int degreeV)) return false;
    _degreeV = degreeV;
    if (!hr.TryGetInt(index++, out int spansU)) return false;
    _spansU = spansU;
    if (!hr.TryGetInt(index++, out int spansV)) return false;
    _spansV = spansV;
    if (!hr.TryGetInt(index++, out int domain)) return false;
    _domain = (RhinoVariationalDomain)domain;
    if (!hr.TryGetInt(index++, out int refinements)) return false;
    _refinements = refinements;
    if (!hr.TryGetDouble(index++, out double stretch)) return false;
    _stretch = stretch;
    if (!hr.TryGetDouble(index++, out double bend)) return false;
    _bend = bend;
    if (!hr.TryGetDouble(index++, out double rocbend)) return false;
    _rocbend = rocbend;
    if (!hr.TryGetDouble(index++, out double uvRotation)) return false;
    _uvRotation = uvRotation;

    Brep brep = CreateResult();
    if (brep != null && brep.IsValid)
    {
      hr.Results[0].UpdateToBrep(brep, null);
      return true;
    }
    return false;
  }

  /// <summary>
  /// Backing store for NextContinuity; new buttons start at G1 until a user picks another
  /// continuity.
  /// </summary>
  private static FillSrfContinuity _nextContinuity { get; set; } = FillSrfContinuity.G1;

  internal class ObjRefComparer : IEqualityComparer<ObjRef>
  {
    public bool Equals(ObjRef x, ObjRef y)
    {
      return x.Document.RuntimeSerialNumber == y.Document.RuntimeSerialNumber
        && x.RuntimeSerialNumber == y.RuntimeSerialNumber
        && x.ObjectId == y.ObjectId
        && x.GeometryComponentIndex == y.GeometryComponentIndex;
    }

    /// <summary>
    /// Leaves out the ObjRef serial, which stays consistent with Equals because equal references
    /// share the three hashed keys.
    /// </summary>
    public int GetHashCode(ObjRef obj)
    {
      return (int)obj.Document.RuntimeSerialNumber ^ obj.ObjectId.GetHashCode() ^ obj.GeometryComponentIndex.GetHashCode();
    }

    internal static ObjRefComparer Default = new ObjRefComparer();
  }

  internal class ObjRefContinuityComparer : IEqualityComparer<ObjRefContinuity>
  {
    public bool Equals(ObjRefContinuity x, ObjRefContinuity y)
    {
      // Compares the same four keys as ObjRefComparer through each item's ObjRef; continuity is
      // ignored.
      return x.ObjRef.Document.RuntimeSerialNumber == y.ObjRef.Document.RuntimeSerialNumber
        && x.ObjRef.RuntimeSerialNumber == y.ObjRef.RuntimeSerialNumber
        && x.ObjRef.ObjectId == y.ObjRef.ObjectId
        && x.ObjRef.GeometryComponentIndex == y.ObjRef.GeometryComponentIndex;
    }

    public int GetHashCode(ObjRefContinuity obj)
    {
      // Delegates to ObjRefContinuity.GetHashCode, which hashes the same keys used here.
      return obj.GetHashCode();
    }

    internal static IEqualityComparer<ObjRefContinuity> Default { get; } = new ObjRefContinuityComparer();
  }

  /// <summary>
  /// Pairs an object reference and its geometry type with a continuity and a GButton that displays
  /// and edits it. The button and the Continuity property are kept in step both ways.
  /// </summary>
  internal class ObjRefContinuity : INotifyPropertyChanged, IAssemblyRestrictedObject
  {
    private FillSrfContinuity _continuity;

    /// <summary>
    /// Curves default to Internal unless a boundary continuity is given.
    /// </summary>
    public static ObjRefContinuity Curve(ObjRef oRef, FillSrfContinuity continuity = FillSrfContinuity.Internal)
    {
      return new ObjRefContinuity(oRef, ObjectType.Curve, continuity);
    }

    /// <summary>
    /// Points are always Internal constraints.
    /// </summary>
    public static ObjRefContinuity Point(ObjRef oRef)
    {
      return new ObjRefContinuity(oRef, ObjectType.Point, FillSrfContinuity.Internal);
    }

    public static ObjRefContinuity Item(ObjRef oRef, ObjectType type, FillSrfContinuity continuity)
    {
      return new ObjRefContinuity(oRef, type, continuity);
    }

    private ObjRefContinuity(ObjRef oRef, ObjectType type, FillSrfContinuity continuity) : this()
    {
      ObjRef = oRef;
      Type = type;
      Continuity = continuity;
    }

    public ObjectType Type { get; private set; }

    public ObjRef ObjRef { get; private set; }

    public FillSrfContinuity Continuity
    {
      get => _continuity;
      set
      {
        if (_continuity != value)
        {
          _continuity = value;
          // Pushes the value to the button. Any PropertyChanged from the button runs
          // OnGButtonChanged, which writes the same value back, and the equality check stops it
          // there.
          GButton.Cont = _continuity;
          RaisePropertyChanged("Continuity");
        }
      }
    }

    public GButton GButton { get; }

    private ObjRefContinuity()
    {
      // The button starts at the shared NextContinuity; the calling constructor then assigns the
      // requested continuity.
      GButton = new GButton(this);
      GButton.Cont = NextContinuity;
      GButton.Enabled = true;
      GButton.PropertyChanged += OnGButtonChanged;
    }

    private void OnGButtonChanged(object sender, EventArgs e)
    {
      // A continuity chosen on a button becomes this item's value and the default for the next
      // constraint created.
      NextContinuity = Continuity = GButton.Cont;
    }

    public override int GetHashCode()
    {
      return (int)ObjRef.Document.RuntimeSerialNumber ^ ObjRef.ObjectId.GetHashCode() ^ ObjRef.GeometryComponentIndex.GetHashCode();
    }

    internal ObjRefContinuity DuplicateRefresh()
    {
      // Builds a new ObjRef from document, id and component index so it resolves against the
      // re-added object, keeping the type and continuity.
      var objRef = new ObjRef(ObjRef.Document, ObjRef.ObjectId, ObjRef.GeometryComponentIndex);
      ObjRefContinuity duplicate = Item(objRef, Type, Continuity);
      duplicate.GButton.Enabled = true;
      return duplicate;
    }

    public bool Editable() => true;

    public event PropertyChangedEventHandler PropertyChanged;

    protected void RaisePropertyChanged([CallerMemberName] string name = null)
    {
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    }
  }
}
