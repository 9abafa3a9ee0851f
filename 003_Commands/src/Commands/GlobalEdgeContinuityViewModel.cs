/*
 * Keeps the per-document state behind an edge continuity dialog: settings profiles, the ids of the
 * objects under evaluation, the evaluation dots and the rows shown in the dialog's EdgeGrid.
 * AddObjects and RemoveObjects change Guids and, when the profile's AutoUpdate is on, call
 * RefreshData. RefreshData clears old dots and overlays, runs GetData to compute dots through
 * EdgeDeviations, then runs UpdateData to grade each dot against the profile tolerances, filter it
 * and fill the grid. CreateEvents and RemoveEvents pair up the static Rhino document and idle
 * subscriptions; the document handlers only record object ids or ask the host dialog to
 * invalidate. HostDialog is passed in at construction and is used for visibility, the grid and
 * idle handling.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Display;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Diagnostics;

namespace Commands.Commands;

/// <summary>
/// One grid row: the dot's id and its maximum distance, tangent angle, Abs and Rel values, in the
/// order UpdateData formats them.
/// </summary>
internal record struct EvalData(int Id, double Dist, double Tan, double Abs, double Rel);

class GlobalEdgeContinuityViewModel : ViewModel
{
    /// <summary>
    /// Profiles are keyed by profile name; LoadProfiles ensures at least one entry exists before
    /// CurrentProfile is picked from it.
    /// </summary>
    public Dictionary<String, EvaluationSettingsProfile> Profiles { get; private set; }
    public EvaluationSettingsProfile CurrentProfile { get; private set; }
    /// <summary>
    /// The color and ZoomLevel properties read and write through to CurrentProfile, so replacing
    /// CurrentProfile changes what they return; each setter raises a change only when the value
    /// actually differs.
    /// </summary>
    public Eto.Drawing.Color G0Color { get { return CurrentProfile.G0Color; } set { if (CurrentProfile.G0Color != value) { CurrentProfile.G0Color = value; RaisePropertyChanged(nameof(G0Color)); } } }
    public Eto.Drawing.Color G1Color { get { return CurrentProfile.G1Color; } set { if (CurrentProfile.G1Color != value) { CurrentProfile.G1Color = value; RaisePropertyChanged(nameof(G1Color)); } } }
    public Eto.Drawing.Color G2Color { get { return CurrentProfile.G2Color; } set { if (CurrentProfile.G2Color != value) { CurrentProfile.G2Color = value; RaisePropertyChanged(nameof(G2Color)); } } }
    public Eto.Drawing.Color FailColor { get { return CurrentProfile.FailColor; } set { if (CurrentProfile.FailColor != value) { CurrentProfile.FailColor = value; RaisePropertyChanged(nameof(FailColor)); } } }

    public int CurrentDotIndex
    {
        get => _currentDotIndex; set { if (_currentDotIndex != value) { _currentDotIndex = value; RaisePropertyChanged(nameof(CurrentDotIndex)); } }
    }
    /// <summary>
    /// -1 is the starting value and the one ResetProfileToDefault restores.
    /// </summary>
    private int _currentDotIndex = -1;
    /// <summary>
    /// Number of decimals shown in the distance column; the constructor overwrites this default
    /// from the document tolerance and display precision.
    /// </summary>
    public int Precision { get; set; } = 4;
    public int ZoomLevel { get { return CurrentProfile.ZoomLevel; } set { if (CurrentProfile.ZoomLevel != value) { CurrentProfile.ZoomLevel = value; RaisePropertyChanged(nameof(ZoomLevel)); } } }

    internal List<EvalDot> EvaluationDots { get; } = new List<EvalDot>();
    internal bool ShowDialogWithoutData { get; set; } = false;
    /// <summary>
    /// Ids under evaluation; RefreshData strips any id that is also in autoAddedIds before
    /// recomputing.
    /// </summary>
    internal HashSet<Guid> Guids { get; } = new HashSet<Guid>();
    /// <summary>
    /// Filled by the document event handlers below, which only add ids to these sets and never
    /// remove them.
    /// </summary>
    internal HashSet<Guid> addedObjects { get; } = new HashSet<Guid>();
    internal HashSet<Guid> deletedObjects { get; } = new HashSet<Guid>();
    internal HashSet<Guid> undeletedObjects { get; } = new HashSet<Guid>();
    /// <summary>
    /// Ids that GetData took from the expanded list of EdgeDeviations rather than from the user;
    /// AddObjects removes an id from here when the user picks it, so RefreshData keeps it.
    /// </summary>
    internal HashSet<Guid> autoAddedIds { get; } = new HashSet<Guid>();
    internal List<EvalDot> temporaryDots = new List<EvalDot>();
    internal List<Guid> temporaryGuidList = new List<Guid>();
    /// <summary>
    /// Rows backing the grid, rebuilt by UpdateData in the same order as the DataStore rows.
    /// </summary>
    internal FilterCollection<EvalData> data = new FilterCollection<EvalData>();
    internal List<string> modifiedDots = new List<string>();

    public RhinoDoc Doc { get; }
    private GECDialog HostDialog { get; }

    /// <summary>
    /// LoadProfiles does not use Doc, so it can run before Doc and HostDialog are assigned.
    /// </summary>
    public GlobalEdgeContinuityViewModel(RhinoDoc doc, GECDialog dialog)
    {
        // Load the stored profiles if any, otherwise initialize a new dictionary
        LoadProfiles();

        Doc = doc;
        HostDialog = dialog;

        double modelAbsTol = Doc.ModelAbsoluteTolerance;
        // Example: a tolerance of 0.001 gives 3 digits, plus one is 4; with a display precision of
        // 6 the larger value, 6, wins.
        int toleranceDigits = DigitsAfterDecimal(modelAbsTol) + 1;
        Precision = Math.Max(toleranceDigits, Doc.ModelDistanceDisplayPrecision);
    }

    /// <summary>
    /// Tries to load settings profiles from disk. Otherwise returns an empty dictionary of profiles.
    /// </summary>
    void LoadProfiles()
    {
        Dictionary<String, EvaluationSettingsProfile> profiles;

        // If loading fails, an existing Profiles dictionary is kept; during construction it is
        // still null, so a new empty one is made.
        if (EvaluationSettingsProfile.TryLoad(out profiles))
            Profiles = profiles ?? new Dictionary<String, EvaluationSettingsProfile>();
        else if (Profiles == null)
            Profiles = new Dictionary<String, EvaluationSettingsProfile>();

        // Ensure we have at least the factory preset
        if (Profiles.Count == 0)
        {
            // An empty store, loaded or new, gets the default profile under its own name, so
            // FirstOrDefault below has an entry to pick.
            EvaluationSettingsProfile factoryProf = EvaluationSettingsProfile.Default;
            Profiles.Add(factoryProf.Name, factoryProf);
        }

        // Set the currently active profile to the first one
        CurrentProfile = Profiles.FirstOrDefault().Value;
    }

    // Method to reset CurrentProfile to default
    public void ResetProfileToDefault()
    {
        EvaluationSettingsProfile defaultProfile = EvaluationSettingsProfile.Default;

        // Set CurrentProfile to the default preset
        CurrentProfile = defaultProfile;

        // Removing first lets Add replace any entry with the same name, since Dictionary.Add
        // throws on a duplicate key.
        Profiles.Remove(defaultProfile.Name);
        Profiles.Add(defaultProfile.Name, defaultProfile);

        CurrentDotIndex = -1;

        // Notify that the CurrentProfile and its properties have changed
        RaisePropertyChanged(nameof(CurrentProfile));
        // The color properties read from CurrentProfile, so they are raised too, letting bindings
        // pick up the new profile's colors.
        RaisePropertyChanged(nameof(G0Color));
        RaisePropertyChanged(nameof(G1Color));
        RaisePropertyChanged(nameof(G2Color));
        RaisePropertyChanged(nameof(FailColor));
    }

    #region Event handling
    public void CreateEvents()
    {
        // Unsubscribing first keeps repeated CreateEvents calls from attaching each handler twice;
        // removing a handler that was never added does nothing.
        RemoveEvents();

        // These RhinoDoc events are static and fire for every open document, so the handlers also
        // see objects from other documents.
        RhinoDoc.UndeleteRhinoObject += OnUndeleteRhinoObject;
        RhinoDoc.AddRhinoObject += OnAddRhinoObject;
        RhinoDoc.DeleteRhinoObject += OnDeleteRhinoObject;
        RhinoDoc.ActiveDocumentChanged += OnActiveDocumentChanged;
        RhinoApp.Idle += HostDialog.OnIdle;
    }

    public void RemoveEvents()
    {
        RhinoDoc.UndeleteRhinoObject -= OnUndeleteRhinoObject;
        RhinoDoc.AddRhinoObject -= OnAddRhinoObject;
        RhinoDoc.DeleteRhinoObject -= OnDeleteRhinoObject;
        RhinoDoc.ActiveDocumentChanged -= OnActiveDocumentChanged;
        RhinoApp.Idle -= HostDialog.OnIdle;

        // Redraws Doc's views on every call, including the call made from CreateEvents.
        Doc.Views.Redraw();
    }

    void OnActiveDocumentChanged(object sender, DocumentEventArgs e)
    {
        try
        {
            // The event is global, so only a switch back to this view model's document triggers
            // TotalInvalidate; any exception is swallowed.
            var newActive = RhinoDoc.ActiveDoc;
            if (newActive != null && newActive.RuntimeSerialNumber == Doc.RuntimeSerialNumber)
                HostDialog?.TotalInvalidate(null, null);
        }
        catch { }
    }

    void OnDeleteRhinoObject(object sender, RhinoObjectEventArgs e)
    {
        // Records every deleted id, whether or not it is under evaluation.
        deletedObjects.Add(e.ObjectId);
    }

    void OnUndeleteRhinoObject(object sender, RhinoObjectEventArgs e)
    {
        // Unlike adds and deletes, undeletes are kept only for ids currently under evaluation.
        if (Guids.Contains(e.ObjectId)) undeletedObjects.Add(e.ObjectId);
    }

    void OnAddRhinoObject(object sender, RhinoObjectEventArgs e)
    {
        addedObjects.Add(e.ObjectId);
    }
    #endregion

    #region Buttons
    public void AddObjects(object sender, EventArgs e)
    {
        // The dialog is hidden while the user picks in the viewport and shown again in finally,
        // also when picking is cancelled or throws.
        HostDialog.Visible = false;
        try
        {
            // Count before picking; if it is unchanged afterwards nothing new was added and the
            // refresh is skipped.
            int cnt = Guids.Count;

            Rhino.Input.Custom.GetObject go = new Rhino.Input.Custom.GetObject();
            go.SetCommandPrompt(Localization.LocalizeString("Select (poly)surfaces to add to the evaluation", 2850));
            go.GeometryFilter = ObjectType.Surface | ObjectType.Brep;
            go.AcceptNothing(true);
            go.DeselectAllBeforePostSelect = false;
            // GetMultiple(1, 0) asks for at least one object with no upper limit; with
            // AcceptNothing, pressing Enter gives a non-Object result and returns early.
            Rhino.Input.GetResult result = go.GetMultiple(1, 0);
            if (result != Rhino.Input.GetResult.Object)
                return;

            if (go.ObjectCount < 1)
                return;

            int count = go.ObjectCount;
            for (int i = 0; i < count; i++)
            {
                Rhino.DocObjects.ObjRef objref = go.Object(i);
                Rhino.DocObjects.RhinoObject obj = objref.Object();
                if (obj == null) continue;
                // Only Brep, SubD and Extrusion objects are kept; anything else that passed the
                // geometry filter is skipped.
                if (obj.ObjectType is not ObjectType.Brep and not ObjectType.SubD and not ObjectType.Extrusion) continue;
                Guids.Add(obj.Id);
                // Picking an auto-added id makes it user-chosen, so the next RefreshData no longer
                // strips it.
                autoAddedIds.Remove(obj.Id); // User selected — no longer auto-added
            }

            // Clears the document selection once the ids have been taken.
            Doc.Objects.UnselectAll();

            if (Guids.Count == cnt)
                return;

            if (CurrentProfile.AutoUpdate) RefreshData();
        }
        catch { }
        finally { HostDialog.Visible = true; }
    }

    public void RemoveObjects(object sender, EventArgs e)
    {
        HostDialog.Visible = false;
        try
        {
            int cnt = Guids.Count;

            Rhino.Input.Custom.GetObject go = new Rhino.Input.Custom.GetObject();
            go.SetCommandPrompt(Localization.LocalizeString("Select (poly)surfaces to remove from the evaluation", 2851));
            go.GeometryFilter = ObjectType.Surface | ObjectType.Brep;
            go.AcceptNothing(true);
            go.DeselectAllBeforePostSelect = false;
            Rhino.Input.GetResult result = go.GetMultiple(1, 0);
            if (result != Rhino.Input.GetResult.Object)
                return;

            if (go.ObjectCount < 1)
                return;

            int count = go.ObjectCount;
            for (int i = 0; i < count; i++)
            {
                Rhino.DocObjects.ObjRef objref = go.Object(i);
                Rhino.DocObjects.RhinoObject obj = objref.Object();
                if (obj == null) continue;
                if (obj.ObjectType is not ObjectType.Brep and not ObjectType.SubD and not ObjectType.Extrusion) continue;
                // Mirrors AddObjects but removes ids; autoAddedIds is left as it is.
                Guids.Remove(obj.Id);
            }

            Doc.Objects.UnselectAll();

            if (Guids.Count == cnt)
                return;

            if (CurrentProfile.AutoUpdate) RefreshData();
        }
        catch { }
        finally { HostDialog.Visible = true; }
    }

    public void OnZebraToggle(object sender, EventArgs e)
    {
        // The flag is flipped first and then decides which script runs.
        CurrentProfile.ShowZebra = !CurrentProfile.ShowZebra;

        // Redraw stays off while objects are selected, the script runs and they are deselected,
        // then it is turned back on with a single redraw at the end.
        Doc.Views.RedrawEnabled = false;

        if (CurrentProfile.ShowZebra)
        {
            foreach (Guid id in Guids)
            {
                // Evaluated objects are selected before the scripted Zebra command and deselected
                // after it, so the command works on them.
                Doc.Objects.Select(id, true, true, true, true, true, false);
            }

            RhinoApp.RunScript("_noecho -_Zebra", false);

            foreach (Guid id in Guids)
            {
                Doc.Objects.Select(id, false, true, true, true, true, false);
            }
        }
        else
        {
            RhinoApp.RunScript("_noecho -_ZebraOff",false);
        }

        Doc.Views.RedrawEnabled = true;
        Doc.Views.Redraw();
    }

    public void RefreshData()
    {
        // Removes every UIDot overlay from the document before the dot list is rebuilt; UpdateData
        // adds them back.
        UIDot[] uiDots = Doc.ViewUserInterface.Find<UIDot>();
        if (uiDots != null)
            Doc.ViewUserInterface.Remove(uiDots);
        EvaluationDots.Clear();
        // Auto-added ids from the last run are dropped so that GetData derives them again from the
        // user's own ids.
        foreach (Guid auto in autoAddedIds)
        {
            Guids.Remove(auto);
        }

        autoAddedIds.Clear();

        // With no ids, UpdateData still runs on the empty dot list, which sets an empty DataStore
        // and redraws.
        if (Guids.Count == 0)
        {
            UpdateData();
        }
        else
        {
            GetData();
            UpdateData();
        }
    }

    /// <summary>
    /// Computes dots through EdgeDeviations for the current Guids; afterwards Guids holds the orig
    /// list it returns and autoAddedIds holds the expanded one.
    /// </summary>
    public void GetData()
    {
        List<int> ids = new List<int>();
        List<double> distMaxs = new List<double>();
        List<double> tanMaxs = new List<double>();
        List<double> absMaxs = new List<double>();
        List<double> relMaxs = new List<double>();

        try
        {
            Doc.Views.Redraw();

            EdgeDeviations deviations = new EdgeDeviations(this, CurrentProfile);
            deviations.GetEdgeDeviations(Doc, Guids.ToList(), out List<Guid> orig, out List<Guid> expanded);

            foreach (Guid g in expanded)
                autoAddedIds.Add(g);

            // If EvaluationDots is still empty after the call, the grid is cleared and Guids is
            // left unchanged.
            if (EvaluationDots.Count == 0)
            {
                HostDialog.EdgeGrid.DataStore = null;
                return;
            }

            // Guids is replaced wholesale by the orig list returned from the deviation call.
            Guids.Clear();
            foreach (Guid g in orig)
                Guids.Add(g);
        }
        catch (Exception e)
        {
            // Exceptions are swallowed; the message is printed only when a debugger is attached
            // and the second condition also holds.
            if (Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
                RhinoApp.WriteLine(e.Message);
        }

        // The progress meter is hidden on every path that reaches here, including after an
        // exception.
        Rhino.UI.StatusBar.HideProgressMeter();

        foreach (EvalDot dot in EvaluationDots)
        {
            double distMax = dot.MaxDist;
            double angleMax = dot.MaxAngle;
            double absMax = dot.MaxAbs;
            double relMax = dot.MaxRel;

            ids.Add(dot.id);
            distMaxs.Add(distMax);
            tanMaxs.Add(angleMax);
            absMaxs.Add(absMax);
            relMaxs.Add(relMax);
        }
    }

    /// <summary>
    /// Grades each dot, filters the dots by DotMode and rebuilds both data and the grid rows; it
    /// also adds each dot's UIDot back to the document.
    /// </summary>
    public void UpdateData()
    {
        List<int> ids = new List<int>();
        List<double> distMaxs = new List<double>();
        List<double> tanMaxs = new List<double>();
        List<double> absMaxs = new List<double>();
        List<double> relMaxs = new List<double>();

        // Get the passed DotMode
        ContinuityType dotMode = CurrentProfile.DotMode;

        foreach (EvalDot dot in EvaluationDots)
        {
            Doc.ViewUserInterface.Add(dot.UIDot);

            dot.Level = ContinuityType.None;

            double distMax = dot.MaxDist;
            double angleMax = dot.MaxAngle;
            double absMax = dot.MaxAbs;
            double relMax = dot.MaxRel;
            double relMaxValue = dot.Rels.Max();
            double relMinValue = dot.Rels.Min();
            bool hasKink = dot.hasKink;
            // Example: with ATol 0.1 and DTol 0.01, a dot with MaxAngle 0.05, MaxDist 0.005 and no
            // kink starts at G2; with a kink it takes the next branch and is G1; with MaxAngle 0.2
            // only distance passes and it is G0; with MaxDist 0.02 it is None.
            if (angleMax <= CurrentProfile.ATol && distMax <= CurrentProfile.DTol && !hasKink)
            {
                // DotMode caps the level: the dot is lowered to G1 or G0 when DotMode compares
                // below those levels.
                dot.Level = ContinuityType.G2; // Highest level can stay set, check overrides
                if (dotMode < ContinuityType.G2) dot.Level = ContinuityType.G1;
                if (dotMode < ContinuityType.G1) dot.Level = ContinuityType.G0;
                // ids follows EvaluationDots order and each id is later used as an index into
                // EvaluationDots and the max lists, so every dot.id must equal its position in the
                // list.
                ids.Add(dot.id);
            }
            else if (angleMax <= CurrentProfile.ATol && distMax <= CurrentProfile.DTol)
            {
                if (!ids.Contains(dot.id))
                {
                    dot.Level = ContinuityType.G1;
                    if (dotMode < ContinuityType.G1) dot.Level = ContinuityType.G0;
                }
                ids.Add(dot.id);
            }
            else if (distMax <= CurrentProfile.DTol)
            {
                if (!ids.Contains(dot.id)) dot.Level = ContinuityType.G0;
                ids.Add(dot.id);
            }
            else
            {
                dot.Level = ContinuityType.None;
                ids.Add(dot.id);
            }

            distMaxs.Add(distMax);
            tanMaxs.Add(angleMax);
            absMaxs.Add(absMax);
            relMaxs.Add(relMax);
        }

        int cnt = ids.Count;
        {
            List<int> filteredIds = new List<int>();

            // In G0 mode only failing (None) dots are listed, unless ShowGoodEdges adds the rest.
            if (CurrentProfile.DotMode == ContinuityType.G0)
            {
                foreach (int a in ids)
                {
                    EvalDot dot = this.EvaluationDots[a];
                    if (dot.Level == ContinuityType.None || CurrentProfile.ShowGoodEdges)
                        filteredIds.Add(a);
                }
            }
            else if (CurrentProfile.DotMode == ContinuityType.G1)
            {
                // In G1 mode dots below G1 are listed, except those whose MaxAngle exceeds AMax
                // while ShowFiltered is off; dots at G1 or above need ShowGoodEdges.
                foreach (int a in ids)
                {
                    EvalDot dot = this.EvaluationDots[a];
                    if (dot.Level < ContinuityType.G1)
                    {
                        if (dot.MaxAngle > CurrentProfile.AMax && !CurrentProfile.ShowFiltered)
                            continue;

                        filteredIds.Add(a);
                    }
                    else if (CurrentProfile.ShowGoodEdges)
                        filteredIds.Add(a);
                }
            } 
            else if (CurrentProfile.DotMode == ContinuityType.G2)
            {
                // G2 mode works the same way with a G2 threshold and also hides dots whose MaxRel
                // exceeds CRMax, unless ShowFiltered is on.
                foreach (int a in ids)
                {
                    EvalDot dot = this.EvaluationDots[a];
                    if (dot.Level < ContinuityType.G2)
                    {
                        if (dot.MaxRel > CurrentProfile.CRMax && !CurrentProfile.ShowFiltered)
                            continue;

                        if (dot.MaxAngle > CurrentProfile.AMax && !CurrentProfile.ShowFiltered)
                            continue;

                        filteredIds.Add(a);
                    }
                    else if (CurrentProfile.ShowGoodEdges)
                        filteredIds.Add(a);
                }
            }

            // When DotMode is none of the three modes above, filteredIds stays empty and the grid
            // ends up with no rows.
            this.data.Clear();

            List<string> collection = new List<string>();
            List<object> list_out = new List<object>();

            // Both branches build five strings per row: the id, the distance with Precision
            // decimals, the tangent with 3, Abs with 4 and Rel with 3; the non-macOS branch adds
            // leading spaces. The invariant culture keeps the decimal mark a dot.
            if (Rhino.Runtime.HostUtils.RunningOnOSX)
            {
                foreach (int l in filteredIds)
                {
                    EvalData d = new EvalData(l, distMaxs[l], tanMaxs[l], absMaxs[l], relMaxs[l]);
                    data.Add(d);

                    collection.Add(d.Id.ToString());
                    collection.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:F" + this.Precision.ToString() + "}   ", d.Dist));
                    collection.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:F3}   ", d.Tan));
                    collection.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:F4}   ", d.Abs));
                    collection.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:F3}   ", d.Rel));

                    // A new list is started after each row because the list just added becomes
                    // that row.
                    list_out.Add(collection);
                    collection = new List<string>();
                }
            }
            else
            {
                foreach (int m in filteredIds)
                {
                    EvalData d = new EvalData(m, distMaxs[m], tanMaxs[m], absMaxs[m], relMaxs[m]);
                    data.Add(d);

                    collection.Add("  " + d.Id.ToString());
                    collection.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture, " {0:F" + this.Precision.ToString() + "}   ", d.Dist));
                    collection.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture, " {0:F3}   ", d.Tan));
                    collection.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture, " {0:F4}   ", d.Abs));
                    collection.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture, " {0:F3}   ", d.Rel));

                    list_out.Add(collection);
                    collection = new List<string>();
                }
            }

            // Setting DataStore replaces all grid rows at once.
            HostDialog.EdgeGrid.DataStore = list_out;
            Doc.Views.Redraw();
        }
    }
    #endregion

    #region Helpers
    /// <summary>
    /// Counts the digits after '.' in the invariant-culture text, ignoring trailing zeros: 0.0010
    /// prints as "0.001" and gives 3, and 2 gives 0. Values printed in exponent form, such as
    /// 1E-05, have no '.' and also give 0.
    /// </summary>
    public static int DigitsAfterDecimal(double value)
    {
        string s = value.ToString(System.Globalization.CultureInfo.InvariantCulture);
        int dotIndex = s.IndexOf('.');
        if (dotIndex < 0)
            return 0;

        // Trim trailing zeros
        int end = s.Length;
        while (end > dotIndex + 1 && s[end - 1] == '0') end--;
        // For "0.001", dotIndex is 1 and end is 5, so the result is 3.
        return end - dotIndex - 1;
    }
    #endregion
}
