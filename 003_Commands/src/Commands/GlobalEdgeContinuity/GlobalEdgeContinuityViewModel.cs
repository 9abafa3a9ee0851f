/*
 * Binds the continuity panel to a GecSession, creating one instance per RhinoDoc and caching it in
 * the document's runtime data. Each settings property reads and writes the session's current
 * profile. Display settings only raise change notifications, while tolerance and sample settings
 * also refresh the session's data. Every raised property also raises a matching "CanEdit" name, so
 * editability can follow the current source. Results flow from the session's ResultsChanged event
 * into BuildRows, which formats one row per listed or selected dot. The rows are then either
 * handed to RowsReady or merged into the bound data collection by ApplyRows.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;
using Rhino.Runtime;
using Rhino.UI;

namespace Commands.Commands.GlobalEdgeContinuity
{
    internal class GlobalEdgeContinuityViewModel : ViewModel, IConditionallyEditableProperty
    {
        private RelayCommand _addObjectsCommand;
        private RelayCommand _removeObjectsCommand;
        private RelayCommand _removeAllObjectsCommand;

        /// <summary>
        /// Returns null for a null document; otherwise the first request for a document creates the
        /// view model and later requests return the same one.
        /// </summary>
        public static GlobalEdgeContinuityViewModel FromDocument(RhinoDoc doc) =>
            doc?.RuntimeData.GetValue(typeof(GlobalEdgeContinuityViewModel),
                rhinoDoc => new GlobalEdgeContinuityViewModel(rhinoDoc));

        public static GlobalEdgeContinuityViewModel FromDocument(uint documentSerialNumber) =>
            FromDocument(RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber));

        /// <summary>
        /// Whether the panel is shown even when the session holds no objects.
        /// </summary>
        internal bool ShowPanelWithoutData { get; set; } = true;

        /// <summary>
        /// Number of decimals shown for distances in the rows; angle and relative columns always
        /// use three.
        /// </summary>
        public int Precision { get; set; } = 4;
        /// <summary>
        /// Rows bound to the panel list. ApplyRows either updates them in place or clears and
        /// refills them.
        /// </summary>
        internal FilterCollection<EvalRow> data = new FilterCollection<EvalRow>();

        public GlobalEdgeContinuityViewModel(RhinoDoc doc)
        {
            Session = new GecSession(doc);
            Session.ResultsChanged += BuildRows;
            // Selection feedback only — not a data update.
            Session.SelectionChanged += () => RaisePropertyChanged(nameof(CurrentDotIndices));
            // Show at least one digit more than the absolute tolerance has.
            int newPrecision = DigitsAfterDecimal(doc.ModelAbsoluteTolerance) + 1;
            // Example: an absolute tolerance of 0.001 gives 3 digits plus 1, so 4; with a display
            // precision of 3, Precision becomes 4.
            Precision = Math.Max(newPrecision, doc.ModelDistanceDisplayPrecision);
        }

        // State/evaluation lives in the session; this class is the panel's
        // Eto binding layer over it.
        internal GecSession Session { get; }
        public RhinoDoc Doc => Session.Doc;
        public EvaluationSettingsProfile CurrentProfile => Session.CurrentProfile;
        internal List<EvalDot> EvaluationDots => Session.EvaluationDots;

        public IGECDataProvider DataProvider
        {
            get => Session.Provider;
            set
            {
                // Providers are compared by reference, so assigning the current provider again
                // does no unhooking, notifying or refreshing.
                if (Session.Provider == value) return;
                // The old provider is unhooked first, so its property changes stop reaching the
                // panel.
                if (Session.Provider != null)
                    Session.Provider.PropertyChanged -= OnDataProviderPropertyChanged;

                Session.SetProvider(value);

                if (value != null)
                    value.PropertyChanged += OnDataProviderPropertyChanged;

                RaiseProfileChanged();      // the source may have flipped the profile editability flags
                RaisePropertyChanged(nameof(DataProvider));
                RaisePropertyChanged(nameof(CanEditTolerances));
                RaisePropertyChanged(nameof(CanRestoreDefaults));
                _addObjectsCommand?.UpdateCanExecute();
                _removeObjectsCommand?.UpdateCanExecute();
                _removeAllObjectsCommand?.UpdateCanExecute();
                // Data is refreshed last, so evaluation runs against the new source and profile.
                Session.RefreshData();
            }
        }

        /// <summary>
        /// Calls the base raise directly, so a forwarded provider property does not also raise its
        /// "CanEdit" partner the way the override does.
        /// </summary>
        private void OnDataProviderPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Mirror provider property changes so the panel updates itself.
            base.RaisePropertyChanged(e.PropertyName);
        }

        // "CanEdit" + name is the source-aware gating protocol: fixed
        // profile fields are only enabled in a source's edit mode.
        protected override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
            // Example: a change to DTol raises both "DTol" and "CanEditDTol".
            base.RaisePropertyChanged("CanEdit" + propertyName);
        }

        // Provider switches swap the whole profile: re-raise every delegating
        // property so the viewmodel re-reads the fields of the new profile.
        private static readonly string[] ProfileProperties =
        {
            nameof(G0Color), nameof(G1Color), nameof(G2Color), nameof(FailColor),
            nameof(TextDotHeight), nameof(ConduitVisible), nameof(labelsOrGraph),
            nameof(DotMode), nameof(GraphScale), nameof(Samples), nameof(WireThickness),
            nameof(DisplaySettingsExpanded), nameof(EvaluationSettingsExpanded),
            nameof(ShowFiltered), nameof(ShowGoodEdges), nameof(AutoUpdate),
            nameof(DTol), nameof(DMax), nameof(ATol), nameof(AMax), nameof(CRTol),
            nameof(CRMax), nameof(FlatRadius), nameof(ZoomLevel)
        };

        /// <summary>
        /// Goes through the override, so each profile property is raised together with its
        /// "CanEdit" partner.
        /// </summary>
        private void RaiseProfileChanged()
        {
            foreach (string property in ProfileProperties)
                RaisePropertyChanged(property);
        }

        private bool Set<T>(T current, T value, Action<EvaluationSettingsProfile, T> assign, [CallerMemberName] string name = null)
        {
            // An unchanged value leaves the profile untouched and raises nothing, which is how
            // setters report "no change" to their callers.
            if (EqualityComparer<T>.Default.Equals(current, value))
                return false;

            // The write goes to whatever profile is current at this moment, so it follows provider
            // switches and resets.
            assign(CurrentProfile, value);
            RaisePropertyChanged(name);
            return true;
        }

        // Tolerances and quality steps re-evaluate the surfaces; display settings don't.
        private void SetAndEvaluate<T>(T current, T value, Action<EvaluationSettingsProfile, T> assign, [CallerMemberName] string name = null)
        {
            // Only an actual change triggers re-evaluation; writing the same tolerance twice costs
            // nothing.
            if (Set(current, value, assign, name))
                Session.RefreshData();
        }

        public Color G0Color
        {
            get => CurrentProfile.G0Color;
            set => Set(G0Color, value, (p, v) => p.G0Color = v);
        }

        public Color G1Color
        {
            get => CurrentProfile.G1Color;
            set => Set(G1Color, value, (p, v) => p.G1Color = v);
        }

        public Color G2Color
        {
            get => CurrentProfile.G2Color;
            set => Set(G2Color, value, (p, v) => p.G2Color = v);
        }

        public Color FailColor
        {
            get => CurrentProfile.FailColor;
            set => Set(FailColor, value, (p, v) => p.FailColor = v);
        }

        public int TextDotHeight
        {
            get => CurrentProfile.TextDotHeight;
            set => Set(TextDotHeight, value, (p, v) => p.TextDotHeight = v);
        }

        public bool ConduitVisible
        {
            get => CurrentProfile.ConduitVisible;
            set => Set(ConduitVisible, value, (p, v) => p.ConduitVisible = v);
        }

        public ConduitItems labelsOrGraph
        {
            get => CurrentProfile.labelsOrGraph;
            set => Set(labelsOrGraph, value, (p, v) => p.labelsOrGraph = v);
        }

        public int WireThickness
        {
            get => CurrentProfile.WireThickness;
            set => Set(WireThickness, value, (p, v) => p.WireThickness = v);
        }

        public bool DisplaySettingsExpanded
        {
            get => CurrentProfile.DisplaySettingsExpanded;
            set => Set(DisplaySettingsExpanded, value, (p, v) => p.DisplaySettingsExpanded = v);
        }

        public bool EvaluationSettingsExpanded
        {
            get => CurrentProfile.EvaluationSettingsExpanded;
            set => Set(EvaluationSettingsExpanded, value, (p, v) => p.EvaluationSettingsExpanded = v);
        }

        public bool ShowFiltered
        {
            get => CurrentProfile.ShowFiltered;
            set => Set(ShowFiltered, value, (p, v) => p.ShowFiltered = v);
        }

        public bool ShowGoodEdges
        {
            get => CurrentProfile.ShowGoodEdges;
            set => Set(ShowGoodEdges, value, (p, v) => p.ShowGoodEdges = v);
        }

        public bool AutoUpdate
        {
            get => CurrentProfile.AutoUpdate;
            set => Set(AutoUpdate, value, (p, v) => p.AutoUpdate = v);
        }

        public double AMax
        {
            get => CurrentProfile.AMax;
            set => Set(AMax, value, (p, v) => p.AMax = v);
        }

        public double CRMax
        {
            get => CurrentProfile.CRMax;
            set => Set(CRMax, value, (p, v) => p.CRMax = v);
        }

        public int ZoomLevel
        {
            get => CurrentProfile.ZoomLevel;
            set => Set(ZoomLevel, value, (p, v) => p.ZoomLevel = v);
        }

        public ContinuityType DotMode
        {
            get => CurrentProfile.DotMode;
            set
            {
                if (Set(DotMode, value, (p, v) => p.DotMode = v))
                    RaisePropertyChanged(nameof(GraphScale));   // gScale now refers to the newly selected mode
            }
        }

        public double GraphScale
        {
            // Graph scale is stored per continuity mode, so both getter and setter use the DotMode
            // in effect at the time of the call.
            get => CurrentProfile.GetGraphScale(DotMode);
            set => Set(GraphScale, value, (p, v) => p.SetGraphScale(DotMode, v));
        }

        public int Samples
        {
            get => CurrentProfile.Samples;
            // The value is clamped before the comparison. For example, setting 123 stores 120, and
            // setting 125 when 120 is stored changes nothing.
            set => SetAndEvaluate(Samples, ClampSamples(value), (p, v) => p.Samples = v);
        }

        // Hard bounds (10..500) plus snapping to multiples of 10.
        internal static int ClampSamples(int value)
        {
            int clamped = Math.Max(10, Math.Min(500, value));
            // Integer division truncates, so 7 becomes 10, 123 becomes 120, 499 becomes 490 and
            // 900 becomes 500.
            return (clamped / 10) * 10;
        }

        public double DTol
        {
            get => CurrentProfile.DTol;
            set => SetAndEvaluate(DTol, value, (p, v) => p.DTol = v);
        }

        public double DMax
        {
            get => CurrentProfile.DMax;
            set => SetAndEvaluate(DMax, value, (p, v) => p.DMax = v);
        }

        public double ATol
        {
            get => CurrentProfile.ATol;
            set => SetAndEvaluate(ATol, value, (p, v) => p.ATol = v);
        }

        public double CRTol
        {
            get => CurrentProfile.CRTol;
            set => SetAndEvaluate(CRTol, value, (p, v) => p.CRTol = v);
        }

        public double FlatRadius
        {
            get => CurrentProfile.FlatRadius;
            set => SetAndEvaluate(FlatRadius, value, (p, v) => p.FlatRadius = v);
        }

        // Tolerances are only editable when the source allows it; same gating
        // for restore defaults.
        public bool CanEditTolerances => Session.Source.UserEditable;

        public bool CanEdit(string propertyName)
        {
            // Per-property rights come from the current source: the document source allows every
            // property, and a provider source asks its provider.
            return Session.Source.CanEdit(propertyName);
        }

        public bool CanRestoreDefaults => Session.Source.UserEditable;

        public void ResetProfileToDefault()
        {
            // Switches the session to the default profile, clears the selection, then re-raises
            // all profile properties so the panel shows the defaults before data is refreshed.
            Session.UseUserProfile(EvaluationSettingsProfile.Default);
            ClearSelection();
            RaiseProfileChanged();
            Session.RefreshData();
        }

        // The selection set lives in the session (survives profile switches);
        // these forward. CurrentDotIndices stays bindable for panel highlighting.
        public HashSet<int> CurrentDotIndices => Session.Selection;

        public void SetSelection(int id) => Session.SetSelection(id);
        public void AddToSelection(int id) => Session.AddToSelection(id);
        public void RemoveFromSelection(int id) => Session.RemoveFromSelection(id);
        public void ClearSelection() => Session.ClearSelection();
        public void SetSelectionRange(IEnumerable<int> ids) => Session.SetSelectionRange(ids);

        /// <summary>
        /// Created on first access. Its enabled state follows the source's editability and is
        /// re-checked whenever the provider changes.
        /// </summary>
        public RelayCommand AddObjectsCommand => _addObjectsCommand ??= new RelayCommand(AddObjects, CanAddObjects);

        public bool CanAddObjects() => Session.Source.UserEditable;

        public void AddObjects()
        {
            try
            {
                // A null pick adds nothing; any exception while picking or adding is swallowed, so
                // the action simply ends.
                var picked = GlobalEdgeContinuityCommand.PickEvaluated(
                    Doc, Localization.LocalizeString("Select (poly)surfaces to add to the evaluation", 2850));
                if (picked != null) AddObjects(picked);
            }
            catch
            {
            }
        }

        internal void AddObjects(IEnumerable<Guid> ids)
        {
            // Goes through the property setter, so turning the conduit on raises notifications
            // before the objects reach the session.
            ConduitVisible = true;
            Session.AddObjects(ids);
        }

        public RelayCommand RemoveObjectsCommand => _removeObjectsCommand ??= new RelayCommand(RemoveObjects, CanRemoveObjects);

        public bool CanRemoveObjects() => Session.Source.UserEditable;

        public void RemoveObjects()
        {
            try
            {
                var picked = GlobalEdgeContinuityCommand.PickEvaluated(
                    Doc, Localization.LocalizeString("Select (poly)surfaces to remove from the evaluation", 2851));
                // A null pick removes nothing; exceptions are swallowed the same way as when
                // adding.
                if (picked != null) Session.RemoveObjects(picked);
            }
            catch
            {
            }
        }

        public RelayCommand RemoveAllObjectsCommand => _removeAllObjectsCommand ??= new RelayCommand(RemoveAllObjects, CanRemoveAllObjects);

        public bool CanRemoveAllObjects() => Session.Source.UserEditable;

        /// <summary>
        /// The method itself does not check editability; only the command's CanExecute does.
        /// </summary>
        public void RemoveAllObjects() => Session.RemoveAllObjects();

        // When set, built rows are handed over instead of being applied directly.
        internal Action<List<EvalRow>> RowsReady { get; set; }

        public void UpdateData() => Session.Publish(true);

        /// <summary>
        /// Runs on each ResultsChanged. It indexes the dots by id, lists the visible dots the
        /// profile marks as listed, adds selected dots that are still present, and formats one row
        /// per id in that order.
        /// </summary>
        private void BuildRows()
        {
            var profile = CurrentProfile;
            var dots = new Dictionary<int, EvalDot>();
            var indices = new List<int>();

            foreach (var dot in EvaluationDots)
            {
                dots[dot.id] = dot;
                if (Session.IsVisible(dot) && ContinuityClassifier.IsListed(dot.Evaluation, dot.Level, profile))
                    indices.Add(dot.id);
            }

            // Selected dots stay in the list even when filtered out. Selected ids that no longer
            // match a current dot are left out, because the row lookup below needs the dot.
            foreach (int index in CurrentDotIndices)
            {
                if (!indices.Contains(index) && dots.ContainsKey(index))
                    indices.Add(index);
            }

            var rows = new List<EvalRow>();
            // On macOS the columns have no leading spaces; elsewhere they get leading padding.
            // Example: with Precision 4, a distance of 0.00123 gives "0.0012   " on macOS and "
            // 0.0012   " elsewhere.
            if (HostUtils.RunningOnOSX)
            {
                foreach (int index in indices)
                {
                    var dot = dots[index];
                    rows.Add(new EvalRow(index, dot.MaxDist, dot.MaxAngle, dot.MaxRel,
                        index.ToString(),
                        string.Format(CultureInfo.InvariantCulture, "{0:F" + Precision + "}   ", dot.MaxDist),
                        string.Format(CultureInfo.InvariantCulture, "{0:F3}   ", dot.MaxAngle),
                        string.Format(CultureInfo.InvariantCulture, "{0:F3}   ", dot.MaxRel)));
                }
            }
            else
            {
                foreach (int index in indices)
                {
                    var dot = dots[index];
                    rows.Add(new EvalRow(index, dot.MaxDist, dot.MaxAngle, dot.MaxRel,
                        "  " + index,
                        string.Format(CultureInfo.InvariantCulture, " {0:F" + Precision + "}   ", dot.MaxDist),
                        string.Format(CultureInfo.InvariantCulture, " {0:F3}   ", dot.MaxAngle),
                        string.Format(CultureInfo.InvariantCulture, " {0:F3}   ", dot.MaxRel)));
                }
            }
            // A RowsReady handler takes over the rows entirely; otherwise they are applied to the
            // bound collection here.
            if (RowsReady != null)
                RowsReady(rows);
            else
                ApplyRows(rows, out _);
        }

        // Reuses the existing rows when the set of row ids is unchanged, updating
        // them in place and reporting the indices that changed; otherwise replaces
        // all rows. Returns whether the existing rows were kept.
        internal bool ApplyRows(List<EvalRow> rows, out List<int> changed)
        {
            changed = new List<int>();
            // In-place reuse needs equal counts and every new id already present. For example,
            // current ids 3, 5, 8 and new ids 5, 3, 8 update positions 1, 0 and 2, and the
            // existing order is kept.
            if (rows.Count == data.Count)
            {
                var indexById = new Dictionary<int, int>();
                for (int index = 0; index < data.Count; index++)
                    indexById[data[index].Id] = index;
                if (rows.All(row => indexById.ContainsKey(row.Id)))
                {
                    foreach (var row in rows)
                    {
                        int index = indexById[row.Id];
                        // A position is reported only when that row's Update says its contents
                        // differed.
                        if (data[index].Update(row))
                            changed.Add(index);
                    }
                    return true;
                }
            }

            // Any difference in count or an unknown id clears and refills the whole collection.
            ReplaceRows(rows);
            return false;
        }

        internal void ReplaceRows(IEnumerable<EvalRow> rows)
        {
            data.Clear();
            data.AddRange(rows);
        }

        public static int DigitsAfterDecimal(double value)
        {
            // Invariant formatting guarantees '.' as the separator. Example: 0.01 gives "0.01", so
            // 2 digits; 5 gives "5", with no point, so 0.
            string text = value.ToString(CultureInfo.InvariantCulture);
            int decimalPoint = text.IndexOf('.');
            if (decimalPoint < 0)
            {
                return 0;
            }

            int end = text.Length;
            // Trailing zeros after the point are not counted, and the loop never moves past the
            // first digit after the point.
            while (end > decimalPoint + 1 && text[end - 1] == '0')
            {
                end--;
            }

            return end - decimalPoint - 1;
        }
    }
}
