using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;

namespace Commands.Commands.GlobalEdgeContinuity
{
    // The Global Edge Continuity working session, one per document. Owns the evaluation
    // lifecycle: determining the objects and surfaces, calculating, laying out the dots.
    internal sealed class GecSession
    {
        private readonly DocumentSelectionSource _selection;

        #region document wiring

        public GecSession(RhinoDoc doc)
        {
            Doc = doc;
            _selection = new DocumentSelectionSource(this);
            Source = _selection;
            LoadProfiles();
        }

        public RhinoDoc Doc { get; }

        // Fires whenever the evaluation changes the dot collection or the display state of
        // its dots; view controllers redraw and requery.
        internal event Action ResultsChanged;

        // Fires after any SetSelection/AddToSelection/RemoveFromSelection/ClearSelection call.
        internal event Action SelectionChanged;

        // Assigned by the launcher; fires when this document becomes the active one.
        internal Action Activated { get; set; }

        internal Action<int> ZoomToSelectedDot { get; set; }

        #endregion

        #region profiles

        readonly List<EvaluationSettingsProfile> _savedProfiles = new List<EvaluationSettingsProfile>();

        internal IReadOnlyList<EvaluationSettingsProfile> SavedProfiles => _savedProfiles;

        // Replaces the last profile, the one in use, with the given one
        internal void UseUserProfile(EvaluationSettingsProfile profile)
        {
            // LoadProfiles guarantees at least one entry, so the last index is always valid here.
            _savedProfiles[_savedProfiles.Count - 1] = profile;
        }

        // Profile currently read by the analysis methods and the dialog
        public EvaluationSettingsProfile CurrentProfile => Source.Settings ?? _savedProfiles[_savedProfiles.Count - 1];

        // Loads the saved profiles, if there are none adds the default profile
        void LoadProfiles()
        {
            // A failed load, a null result or an empty list all fall back to the default profile.
            if (EvaluationSettingsProfile.TryLoad(out var loaded)
                && loaded != null && loaded.Any())
                _savedProfiles.AddRange(loaded);

            // Ensures the list is never empty; CurrentProfile and UseUserProfile index its last
            // element.
            if (_savedProfiles.Count == 0)
                _savedProfiles.Add(EvaluationSettingsProfile.Default);
        }

        #endregion

        #region provider

        // The Evaluation Source the next refresh will read. DocumentSelectionSource
        // while a scripted interface is not in charge - whatever interface goes in
        // charge calls SetProvider.
        internal IEvaluationSource Source { get; private set; }

        // The scripted interface, or null while we are in charge. Kept alongside Source
        // so its events can be subscribed and unsubscribed along with the handoffs.
        internal IGECDataProvider Provider { get; private set; }

        // The user's dots at the first handoff to a provider.
        List<EvalDot> _userDots;

        // The dots the next RefreshData numbers against: empty after a provider takes
        // over, the user's dots from before the first handoff once the session gets
        // them back.
        List<EvalDot> _numberFrom;

        // Handed through to the active scripted interface: null hands the session back
        // to DocumentSelectionSource, otherwise the session reads input from this
        // interface instead of the document objects.
        internal void SetProvider(IGECDataProvider provider)
        {
            // Remember the user's dots when the first provider takes over.
            if (Provider == null && provider != null)
                _userDots = EvaluationDots.ToList();
            // The order matters: the new provider gets an empty numbering base, and handing back
            // (null) restores the dots saved at the first handoff, so user numbering survives any
            // chain of providers.
            _numberFrom = provider != null ? new List<EvalDot>() : _userDots;
            // Cleared only on hand-back, so a switch from one provider to another keeps the user's
            // dots from the first handoff.
            if (provider == null)
                _userDots = null;
            // The old provider is unsubscribed before Provider is overwritten; otherwise its
            // UpdateRequired would still trigger RefreshData after the switch.
            if (Provider != null)
                Provider.UpdateRequired -= OnProviderUpdateRequired;
            Provider = provider;
            // Reset to the document source first, so a null provider leaves the session reading
            // the document.
            Source = _selection;
            if (Provider != null)
            {
                Source = new ProviderSource(Provider);
                Provider.UpdateRequired += OnProviderUpdateRequired;
            }
        }

        void OnProviderUpdateRequired(object sender, EventArgs e) => RefreshData();

        #endregion

        #region object set and staleness

        // Object types the evaluation reads.
        internal const ObjectType EvaluatedTypes =
            ObjectType.Surface | ObjectType.Brep | ObjectType.SubD | ObjectType.Extrusion;

        internal static bool IsEvaluated(RhinoObject o) =>
            o != null && (o.ObjectType & EvaluatedTypes) != 0;

        // All evaluated objects currently in scope.
        internal HashSet<Guid> Guids { get; } = new();

        // Tracked objects that were deleted, kept so an undo or undelete can bring them
        // back into scope.
        internal HashSet<Guid> DeletedGuids { get; } = new();

        // Objects adopted automatically rather than added by the user; dropped again on
        // every full refresh and by AddObjects.
        internal HashSet<Guid> autoAddedIds { get; } = new();
        internal HashSet<Guid> DeletedAutoAddedIds { get; } = new();

        // Adds user-chosen objects; automatically adopted ones are dropped first. Re-evaluates
        // when the set changed and AutoUpdate is on.
        internal void AddObjects(IEnumerable<Guid> ids)
        {
            int before = Guids.Count;
            foreach (var g in autoAddedIds) Guids.Remove(g);
            autoAddedIds.Clear();
            foreach (var id in ids) Guids.Add(id);
            if (Guids.Count != before && CurrentProfile.AutoUpdate)
                RefreshData();
        }

        // Removes objects; re-evaluates when the set changed and AutoUpdate is on.
        internal void RemoveObjects(IEnumerable<Guid> ids)
        {
            int before = Guids.Count;
            foreach (var id in ids) Guids.Remove(id);
            if (Guids.Count != before && CurrentProfile.AutoUpdate)
                RefreshData();
        }

        internal void RemoveAllObjects()
        {
            Guids.Clear();
            RefreshData();
        }

        // Brep -> owning object GUID; a BrepFace only knows its Brep, not its RhinoObject.
        readonly Dictionary<Brep, Guid> _brepToGuid = new();

        // Read-only view of the Brep index.
        internal IReadOnlyDictionary<Brep, Guid> BrepToGuid => _brepToGuid;
        void Register(Brep brep, Guid id)
        {
            if (_brepToGuid.TryGetValue(brep, out var prev))
            {
                // A Brep registered to another object is moved: it is taken out of the old
                // object's list before being booked to the new one, so both indexes agree.
                if (prev == id) return;   // already registered to the same, common case
                RemoveFromIndex(brep, prev);
            }

            // _brepToGuid and _brepsOf must always mirror each other; Register, Unregister and
            // RemoveFromIndex are the only writers besides ClearEvaluationDots.
            _brepToGuid[brep] = id;

            if (!_brepsOf.TryGetValue(id, out var list))
                _brepsOf[id] = list = new List<Brep>();
            list.Add(brep);
        }

        // Removes a Brep from both indexes.
        void Unregister(Brep brep)
        {
            if (!_brepToGuid.TryGetValue(brep, out var id))
                return;

            _brepToGuid.Remove(brep);
            RemoveFromIndex(brep, id);
        }

        // The owning object's Breps are exactly the registered Breps of it.
        readonly Dictionary<Guid, List<Brep>> _brepsOf = new();

        // Removes a single Brep from the _brepsOf index and also removes the Guid key if the GUID has no Breps booked to it. The
        // inverse of Register(). Does nothing if the GUID is not present.
        void RemoveFromIndex(Brep brep, Guid id)
        {
            if (!_brepsOf.TryGetValue(id, out var list))
                return;
            list.Remove(brep);
            // An object with no Breps left loses its key, so BrepsOf returns an empty array
            // instead of an empty list.
            if (list.Count == 0)
                _brepsOf.Remove(id);
        }

        // Returns all Breps registered under a given Guid.
        IReadOnlyList<Brep> BrepsOf(Guid id)
        {
            return _brepsOf.TryGetValue(id, out var list)
                ? list
                : Array.Empty<Brep>();
        }

        /// <summary>
        /// Guid.Empty for a null face or a face whose Brep was never registered.
        /// </summary>
        Guid ObjectOf(BrepFace face) =>
            face != null && _brepToGuid.TryGetValue(face.Brep, out var id) ? id : Guid.Empty;

        // A dot is visible unless one of its surfaces belongs to a hidden document object.
        internal bool IsVisible(EvalDot dot)
        {
            foreach (var face in dot.Surfaces)
            {
                // Faces whose Brep is not indexed, or whose object no longer exists, do not hide
                // the dot.
                if (!_brepToGuid.TryGetValue(face.Brep, out var id)) continue;
                var o = Doc.Objects.FindId(id);
                if (o != null && !o.Visible) return false;
            }
            return true;
        }

        #endregion

        #region surface tracking

        // Resolves the Breps to analyse for the given GUIDs and keeps the indexes pointing
        // at them.
        internal List<BrepFace> LoadFaces(IList<Guid> guids)
        {
            var faces = new List<BrepFace>();
            foreach (var guid in guids)
            {
                var o = Doc.Objects.FindId(guid);
                if (o == null) continue;
                var brep = ToBrep(o);
                if (brep == null) continue;
                Register(brep, guid);
                faces.AddRange(brep.Faces);
            }
            return faces;
        }

        // Faces of every evaluable object whose bounding box reaches within DMax of the start
        // surface, the start surface itself excluded; the ids found are reported through
        // autoAddedGuids.
        internal List<BrepFace> LoadSurroundingFaces(Guid startSurface, out List<Guid> autoAddedGuids)
        {
            var faces = new List<BrepFace>();
            autoAddedGuids = new List<Guid>();

            var start = Doc.Objects.FindId(startSurface);
            // When the start object is not found the box stays invalid, and the distance filter
            // below lets every object through.
            var near = start?.Geometry.GetBoundingBox(false) ?? BoundingBox.Unset;
            // Inflating by DMax widens the search to objects that are not touching but are close
            // enough for an edge gap to matter.
            near.Inflate(CurrentProfile.DMax);   // anything beyond this cannot touch an edge

            var settings = new ObjectEnumeratorSettings
            {
                IncludeLights = false,
                IncludeGrips = false,
                NormalObjects = true,
                LockedObjects = true,    // locked objects are still valid inputs
                HiddenObjects = false,
                ReferenceObjects = false,
                ObjectTypeFilter = EvaluatedTypes
            };

            foreach (var o in Doc.Objects.GetObjectList(settings))
            {
                // The start object is skipped even though it matches the filter; callers load its
                // faces separately.
                if (o.Id == startSurface) continue;
                if (near.IsValid && !BoundingBox.Intersection(near, o.Geometry.GetBoundingBox(false)).IsValid)
                    continue;

                // The id is reported before conversion, so objects that fail to become a Brep are
                // still listed as adopted.
                autoAddedGuids.Add(o.Id);

                var brep = ToBrep(o);
                if (brep == null) continue;
                Register(brep, o.Id);
                faces.AddRange(brep.Faces);
            }
            return faces;
        }

        /// <summary>
        /// A SubD is converted with packed faces; every other evaluated type goes through
        /// Brep.TryConvertBrep and may return null.
        /// </summary>
        static Brep ToBrep(RhinoObject o) =>
            o.Geometry is SubD sd ? sd.ToBrep(SubDToBrepOptions.DefaultPacked) : Brep.TryConvertBrep(o.Geometry);

        #endregion

        #region selection and results

        // Ids of the selected dots; every change raises SelectionChanged.
        internal HashSet<int> Selection { get; } = new();

        internal void SetSelection(int id)
        {
            Selection.Clear();
            // A negative id clears the selection without selecting anything.
            if (id >= 0) Selection.Add(id);
            SelectionChanged?.Invoke();
        }
        internal void AddToSelection(int id)
        {
            Selection.Add(id);
            SelectionChanged?.Invoke();
        }
        internal void RemoveFromSelection(int id)
        {
            Selection.Remove(id);
            SelectionChanged?.Invoke();
        }
        internal void ClearSelection()
        {
            Selection.Clear();
            SelectionChanged?.Invoke();
        }
        internal void SetSelectionRange(IEnumerable<int> ids)
        {
            Selection.Clear();
            foreach (var id in ids) Selection.Add(id);
            SelectionChanged?.Invoke();
        }

        // One dot per edge evaluation, numbered across refreshes.
        internal List<EvalDot> EvaluationDots { get; } = new();
        readonly DotNumbering _numbering = new();

        // Bumps on every publish so observers can tell evaluations apart.
        internal int ResultsVersion { get; private set; }

        // Makes the outcome of an evaluation visible: recomputes every dot's display
        // state, adds the dots to the display and announces the results. Shared by the
        // refreshes, the live drag preview and the finished evaluation.
        internal void Publish(bool redraw = true)
        {
            // Dots are mid-rebuild while a pass runs; the outer RefreshData publishes when it
            // ends.
            if (_evaluating) return;   // nothing is published while a pass runs
            ResultsVersion++;
            var profile = CurrentProfile;
            foreach (var dot in EvaluationDots)
            {
                dot.UIDot.Visible = IsVisible(dot);
                // Every dot is added again on every publish, including dots that are already
                // shown.
                Doc.ViewUserInterface.Add(dot.UIDot);
                // A dot lives across evaluations, so its level is re-read from the current profile.
                dot.Level = ContinuityClassifier.DisplayLevel(ContinuityClassifier.Level(dot.Evaluation, profile), profile.DotMode);
            }
            ResultsChanged?.Invoke();
            if (redraw) Doc.Views.Redraw();
        }

        // Removes every evaluation dot from the display and empties the dot list, the Brep
        // indexes and the numbering.
        internal void ClearEvaluationDots()
        {
            // Removes every UIDot in the document's view interface, not only the ones in
            // EvaluationDots.
            var dots = Doc.ViewUserInterface.Find<UIDot>();
            if (dots != null)
                Doc.ViewUserInterface.Remove(dots);
            EvaluationDots.Clear();
            _brepToGuid.Clear();
            _brepsOf.Clear();
            _restoredDragDots.Clear();
            _numbering.Clear();
        }

        List<EvalDot> GetDotsForSurface(Guid guid)
        {
            return EvaluationDots.Where(d => d.Surfaces.Any(f =>
                _brepToGuid.TryGetValue(f.Brep, out var id) && id == guid)).ToList();
        }

        // Shared by both refreshes: keeps every retained dot's number stable and gives the
        // new dots numbers from DotNumbering, which also sees the removed dots' numbers.
        void Renumber(List<EvalDot> added, IEnumerable<EvalDot> removed)
        {
            var addedSet = new HashSet<EvalDot>(added);
            // Numbers of retained dots are passed to DotNumbering so new dots never take one of
            // them.
            var keptNumbers = EvaluationDots
                .Where(d => !addedSet.Contains(d))
                .Select(d => d.id)
                .ToList();

            // Removed dots are passed with key, position and old number so a new dot at the same
            // key can get its old number back.
            var numbers = _numbering.Assign(
                added.Select(d => (d.Key, d.Position)).ToList(),
                removed.Select(d => new DotNumbering.Numbered(d.Key, d.Position, d.id)).ToList(),
                keptNumbers);

            for (int i = 0; i < added.Count; i++)
            {
                added[i].id = numbers[i];
                added[i].UIDot.Text = numbers[i].ToString();
            }
        }

        // Takes the restored drag dots of the given surfaces out of _restoredDragDots.
        List<EvalDot> TakeRestoredDragDots(ICollection<Guid> surfaceIds)
        {
            // Materialised before removal so the dictionary is not changed while it is enumerated.
            var taken = _restoredDragDots
                .Where(kv => surfaceIds.Contains(kv.Value))
                .Select(kv => kv.Key)
                .ToList();
            foreach (var dot in taken)
                _restoredDragDots.Remove(dot);
            return taken;
        }

        /// <summary>
        /// Existing evaluations are handed to the analyzer along with the profile and the model
        /// tolerance.
        /// </summary>
        GecAnalyzer NewAnalyzer() =>
            new GecAnalyzer(CurrentProfile, Doc.ModelAbsoluteTolerance, EvaluationDots.Select(d => d.Evaluation));

        // Turns the results into dots numbered from firstNumber, adds them to EvaluationDots
        // and empties the results list.
        List<EvalDot> AddDots(List<EdgeEvaluation> results, int firstNumber)
        {
            var added = new List<EvalDot>(results.Count);
            foreach (var evaluation in results)
            {
                var dot = new EvalDot(this, evaluation, KeyOf(evaluation), firstNumber++);
                EvaluationDots.Add(dot);
                added.Add(dot);
            }
            results.Clear();
            return added;
        }

        /// <summary>
        /// A missing face becomes Guid.Empty with face index -1, so one-sided evaluations still get
        /// a key.
        /// </summary>
        ResultKey KeyOf(EdgeEvaluation e) =>
            ResultKey.Of(ObjectOf(e.Faces[0]), e.Faces[0]?.FaceIndex ?? -1,
                         ObjectOf(e.Faces[1]), e.Faces[1]?.FaceIndex ?? -1);

        #endregion

        #region live drag refresh

        internal int LastDragNeighbourFaces { get; private set; }

        // Selected dots kept through a drag refresh although no new dot replaced them, keyed
        // to the dragged surface. Taken back by the next RefreshSurface or PartialRefresh of
        // that surface.
        readonly Dictionary<EvalDot, Guid> _restoredDragDots = new();
        readonly HashSet<Guid> _activeDragGuids = new();
        
        // Builds a Brep preview from grip data. Geometry is never modified.
        static Brep TryBuildBrepFromGrips(RhinoObject obj, GripObject[] grips)
        {
            var clone = Brep.TryConvertBrep(obj.Geometry)?.Duplicate() as Brep;
            // Only single-face Breps get a preview, since the grips are mapped onto the control
            // points of Faces[0].
            if (clone == null || clone.Faces.Count != 1)
                return null;

            var srf = clone.Faces[0].ToNurbsSurface();
            if (srf == null)
                return null;

            bool updated = false;
            foreach (var grip in grips)
            {
                // A grip that controls no surface CV contributes nothing.
                if (grip.GetSurfaceCVIndices(out var cvIndices) == 0)
                    continue;

                foreach (var (u, v) in cvIndices)
                {
                    srf.Points.SetPoint(u, v, grip.CurrentLocation);
                    updated = true;
                }
            }

            // Null when no grip mapped to a CV, so the caller keeps the registered geometry
            // instead of an unchanged copy.
            if (!updated)
                return null;

            return srf.ToBrep();
        }

        // Grip positions seen by the last drag refresh, so an unchanged tick is skipped.
        List<Point3d> _lastGripState = new();

        // Objects already queued for a partial refresh by a replace during the current drag;
        // ProcessGripDrag does not queue them again.
        readonly HashSet<Guid> _recentlyRefreshedByEvent = new();

        // Refreshes every tracked object whose grips moved against a preview built from the
        // grips, skipping ticks where nothing changed; objects that stopped being dragged get
        // a partial refresh.
        internal void ProcessGripDrag()
        {
            if (_evaluating) return;

            // Pre-build preview geometry for all objects being dragged
            var changes = new Dictionary<Guid, List<BrepFace>>();

            var gripLocations = new List<Point3d>();
            // Materialised because RefreshSurface can register Breps while this runs.
            foreach (var id in Guids.Concat(autoAddedIds).ToList())
            {
                var obj = Doc.Objects.FindId(id);
                if (obj == null || !obj.GripsOn) continue;

                var grips = obj.GetGrips();
                if (grips == null || grips.Length == 0) continue;
                // Objects whose grips are on but unmoved are not previewed.
                if (!grips.Any(g => g.Moved)) continue;

                var brepPreview = TryBuildBrepFromGrips(obj, grips);
                if (brepPreview == null) continue;

                changes[id] = brepPreview.Faces.ToList();
                gripLocations.AddRange(grips.Select(g => g.CurrentLocation));
            }

            // A tick is skipped only when the same objects are dragged and every grip is at the
            // same place as on the last tick; an empty change set never skips, so the release path
            // below still runs.
            if (changes.Count > 0
                && _activeDragGuids.SetEquals(changes.Keys)
                && gripLocations.SequenceEqual(_lastGripState))
            {
                return; // live drag tick, no change, skip refresh
            }
            // Stored before the refreshes, so the next tick compares against this tick's
            // positions.
            _lastGripState = gripLocations;

            foreach (var kvpDrag in changes)
            {
                // Each dragged object is analysed against the live previews of the other dragged
                // objects instead of their stale registered Breps.
                var others = changes
                    .Where(kv => kv.Key != kvpDrag.Key)
                    .ToDictionary(kv => kv.Key, kv => kv.Value);

                RefreshSurface(
                    kvpDrag.Key,
                    kvpDrag.Value,
                    others.Count > 0 ? others : null);
            }
            // No redraw here; the drag display redraws on its own schedule.
            if (changes.Count > 0) Publish(redraw: false);

            var visited = new HashSet<Guid>(changes.Keys);
            // Objects dragged on the last tick but not on this one were released; they get a
            // partial refresh against their real geometry, unless a replace event already queued
            // one.
            foreach (var g in _activeDragGuids)
            {
                if (!visited.Contains(g) && !_recentlyRefreshedByEvent.Contains(g))
                    RequestPartialRefresh(g);
            }
            // Event suppression lasts for one tick only.
            _recentlyRefreshedByEvent.Clear();

            _activeDragGuids.Clear();
            _activeDragGuids.UnionWith(visited);
        }

        internal void RefreshSurfaceWithFaces(Guid surfaceId, List<BrepFace> newFaces)
        {
            RefreshSurface(surfaceId, newFaces, null);
            Publish(redraw: true);
        }

        // Re-analyses one surface against new faces: removes its dots, drops its stale
        // Breps and evaluates the new faces against the nearby faces of the other tracked
        // objects. Selected dots with no successor are kept and stay selected.

        // liveNeighbours - optional, supplied during grip drag. When non-null, each entry
        // provides the live preview faces for a neighbour instead of the registered Brep.
        void RefreshSurface(Guid surfaceId, List<BrepFace> newFaces,
                                        Dictionary<Guid, List<BrepFace>> liveNeighbours)
        {
            // Index the new Brep under the surface.
            if (newFaces.Count > 0)
                Register(newFaces[0].Brep, surfaceId);

            var dotsToRemove = GetDotsForSurface(surfaceId);

            // Dots restored by the last refresh of this surface go too.
            foreach (var dot in TakeRestoredDragDots(new[] { surfaceId }))
                if (!dotsToRemove.Contains(dot)) dotsToRemove.Add(dot);

            var selectedDots = dotsToRemove
                .Where(d => Selection.Contains(d.id))
                .Select(d => (dot: d, position: d.Position))
                .ToList();
            // Removed from the selection now and added back after the new dots are numbered, since
            // a new dot can reuse the same number.
            foreach (var item in selectedDots)
                Selection.Remove(item.dot.id);

            foreach (var dot in dotsToRemove)
            {
                Doc.ViewUserInterface.Remove(dot.UIDot);
                EvaluationDots.Remove(dot);
            }

            // Only this surface's own stale Breps are dropped; neighbours stay indexed.
            var currentBrep = newFaces.Count > 0 ? newFaces[0].Brep : null;
            // The Brep just registered is kept; older previews of this surface are dropped.
            var staleBreps = BrepsOf(surfaceId).Where(b => b != currentBrep).ToList();
            foreach (var b in staleBreps) Unregister(b);

            var edited = Guids.Concat(autoAddedIds).Where(g => g != surfaceId).ToList();

            var analyzer = NewAnalyzer();

            // Neighbours: the other tracked objects' faces, with live preview faces where a
            // drag supplies them, narrowed to those near the new faces.
            List<BrepFace> neighbourFaces;
            if (liveNeighbours != null)
            {
                // Dragged neighbours are left out here because their live preview faces are used
                // instead.
                var cachedGuids = edited.Where(g => !liveNeighbours.ContainsKey(g)).ToList();
                neighbourFaces = GetRegisteredNeighbourFaces(cachedGuids);

                foreach (var kv in liveNeighbours)
                {
                    var overrideGuid = kv.Key;
                    var overrideFaces = kv.Value;
                    // Live previews are used only for objects that are tracked or adopted.
                    if (!edited.Contains(overrideGuid)) continue;
                    if (overrideFaces.Count > 0)
                        Register(overrideFaces[0].Brep, overrideGuid);
                    neighbourFaces.AddRange(overrideFaces);
                }
            }
            else
            {
                neighbourFaces = GetRegisteredNeighbourFaces(edited);
            }
            // Only faces within DMax of the new faces are analysed, keeping each drag tick cheap.
            neighbourFaces = NearbyFaces(newFaces, neighbourFaces);

            // Provisional numbers above every current id; Renumber assigns the final ones.
            int firstNumber = EvaluationDots.Count > 0 ? EvaluationDots.Max(d => d.id) + 1 : 0;

            var newResults = new List<EdgeEvaluation>();
            LastDragNeighbourFaces = neighbourFaces.Count;
            analyzer.Analyze(newFaces, neighbourFaces, newResults, null);

            Renumber(AddDots(newResults, firstNumber), dotsToRemove);

            if (selectedDots is { Count: > 0 })
            {
                // Selected dots with no successor on the surface are kept, parked for the
                // next refresh, and stay selected.
                var backupDots = GetDotsForSurface(surfaceId);
                foreach (var (backupDot, _) in selectedDots)
                {
                    // A selected dot that got no successor with its number is put back and parked,
                    // so the user's selection does not vanish mid-drag.
                    if (!backupDots.Any(d => d.id == backupDot.id))
                    {
                        EvaluationDots.Add(backupDot);
                        _restoredDragDots[backupDot] = surfaceId;
                    }
                    Selection.Add(backupDot.id);
                }
            }
        }

        // Faces of the first registered Brep of each object; objects with none are loaded,
        // and registered, from the document.
        List<BrepFace> GetRegisteredNeighbourFaces(IList<Guid> guids)
        {
            var faces = new List<BrepFace>();
            var missing = new List<Guid>();
            foreach (var guid in guids)
            {
                // Only the first registered Brep is used, so an object with several registered
                // Breps contributes one of them.
                var breps = BrepsOf(guid);
                if (breps.Count > 0)
                    faces.AddRange(breps[0].Faces);
                else
                    missing.Add(guid);
            }
            // Objects with nothing registered are read from the document and registered by
            // LoadFaces.
            if (missing.Count > 0)
                faces.AddRange(LoadFaces(missing));
            return faces;
        }

        #endregion

        #region event subscription

        bool _eventsCreated;

        // Subscribes the session to the model's object and document events; does nothing
        // when already subscribed.
        public void CreateEvents()
        {
            // The flag keeps a second call from subscribing the handlers twice, which would run
            // every handler twice per event.
            if (_eventsCreated) return;
            _eventsCreated = true;
            // The order comments state the order in which these events arrive for one edit, which
            // the replace flag relies on.
            RhinoDoc.ReplaceRhinoObject += OnReplaceRhinoObject;       // edit before delete
            RhinoDoc.UndeleteRhinoObject += OnUndeleteRhinoObject;     // undelete before add
            RhinoDoc.AddRhinoObject += OnAddRhinoObject;
            RhinoDoc.DeleteRhinoObject += OnDeleteRhinoObject;
            RhinoDoc.ActiveDocumentChanged += OnActiveDocumentChanged;
            RhinoDoc.ModifyObjectAttributes += OnModifyObjectAttributes;
        }

        // Detaches the session from the model, drops any pending idle work and redraws.
        public void RemoveEvents()
        {
            if (!_eventsCreated) return;
            _eventsCreated = false;
            RhinoDoc.ReplaceRhinoObject -= OnReplaceRhinoObject;
            RhinoDoc.UndeleteRhinoObject -= OnUndeleteRhinoObject;
            RhinoDoc.AddRhinoObject -= OnAddRhinoObject;
            RhinoDoc.DeleteRhinoObject -= OnDeleteRhinoObject;
            RhinoDoc.ActiveDocumentChanged -= OnActiveDocumentChanged;
            RhinoDoc.ModifyObjectAttributes -= OnModifyObjectAttributes;
            // Each pending idle callback is removed together with its flag, so a later Request
            // call can schedule it again.
            RhinoApp.Idle -= OnIdleRefresh; _refreshPending = false;
            RhinoApp.Idle -= OnIdleUpdate; _updatePending = false;
            RhinoApp.Idle -= OnIdlePartialRefresh; _partialRefreshPending = false; _pendingPartialRefreshGuids.Clear();
            RhinoApp.Idle -= OnIdleReplaceCleanup; _replaceCleanupPending = false;
            _isReplacing = false;
            _replacementGuids = null;
            Doc.Views.Redraw();
        }

        #region CReEvent Handlers

        void OnModifyObjectAttributes(object sender, RhinoModifyObjectAttributesEventArgs e)
        {
            // The events are application wide; only this session's document counts.
            if (e.Document?.RuntimeSerialNumber != Doc.RuntimeSerialNumber) return;
            // Only a visibility change needs work, and it needs no evaluation.
            if (e.OldAttributes.Visible != e.RhinoObject.Attributes.Visible)
                RequestUpdate();
        }

        void OnActiveDocumentChanged(object sender, DocumentEventArgs e)
        {
            try
            {
                var a = RhinoDoc.ActiveDoc;
                // Exceptions are swallowed so a failing launcher callback cannot break the
                // document switch.
                if (a != null && a.RuntimeSerialNumber == Doc.RuntimeSerialNumber)
                    Activated?.Invoke();
            }
            catch { }
        }

        bool _refreshPending;

        // Deferred refresh (full evaluation).
        void RequestRefresh()
        {
            // A full refresh covers pending partial refreshes and updates, so they are cancelled
            // instead of running afterwards.
            if (_partialRefreshPending)
            {
                RhinoApp.Idle -= OnIdlePartialRefresh;
                _partialRefreshPending = false;
                _pendingPartialRefreshGuids.Clear();
            }
            if (_updatePending)
            {
                RhinoApp.Idle -= OnIdleUpdate;
                _updatePending = false;
            }
            if (!_refreshPending)
            {
                _refreshPending = true;
                RhinoApp.Idle += OnIdleRefresh;
            }
        }

        bool _partialRefreshPending;
        readonly HashSet<Guid> _pendingPartialRefreshGuids = new();

        void RequestPartialRefresh(Guid guid)
        {
            // Nothing is queued while a full refresh is pending, since it will cover this object
            // too.
            if (_refreshPending) return;   // full refresh already queued
            _pendingPartialRefreshGuids.Add(guid);
            if (!_partialRefreshPending)
            {
                _partialRefreshPending = true;
                RhinoApp.Idle += OnIdlePartialRefresh;
            }
        }

        void OnIdlePartialRefresh(object sender, EventArgs e)
        {
            // Unsubscribed first, making the idle handler one-shot.
            RhinoApp.Idle -= OnIdlePartialRefresh;
            _partialRefreshPending = false;
            // Copied and cleared before PartialRefresh, so requests made during it go into a fresh
            // batch.
            var guids = new HashSet<Guid>(_pendingPartialRefreshGuids);
            _pendingPartialRefreshGuids.Clear();
            PartialRefresh(guids);
        }

        bool _updatePending;

        // Deferred update (no evaluation) for changes that leave geometry alone, such as
        // visibility.
        void RequestUpdate()
        {
            // A pending full refresh publishes anyway.
            if (_refreshPending) return;
            if (!_updatePending)
            {
                _updatePending = true;
                RhinoApp.Idle += OnIdleUpdate;
            }
        }

        void OnIdleUpdate(object sender, EventArgs e)
        {
            RhinoApp.Idle -= OnIdleUpdate;
            _updatePending = false;
            Publish(redraw: true);   // colour/visibility updates - no evaluation needed
        }

        void OnIdleRefresh(object sender, EventArgs e)
        {
            RhinoApp.Idle -= OnIdleRefresh;
            _refreshPending = false;
            RefreshData();
        }

        #endregion

        #region replace/add/delete/undelete handlers

        bool _isReplacing;
        Tuple<Guid, Guid> _replacementGuids;
        bool _replaceCleanupPending;

        void OnReplaceRhinoObject(object sender, RhinoReplaceObjectEventArgs e)
        {
            // A replace arrives as a delete and an add; the flag and id pair let those handlers
            // tell it apart from a real delete.
            if (e.DocumentSerialNumber != Doc.RuntimeSerialNumber) return;
            _isReplacing = true;
            var oldId = e.OldRhinoObject.Id;
            var newId = e.NewRhinoObject.Id;
            // An empty new id means the object kept its id.
            if (newId.Equals(Guid.Empty)) newId = oldId;
            _replacementGuids = new Tuple<Guid, Guid>(oldId, newId);
            if (!_replaceCleanupPending)
            {
                _replaceCleanupPending = true;
                // Idle cleanup clears the flag even if no add event clears it first.
                RhinoApp.Idle += OnIdleReplaceCleanup;
            }
        }

        void OnIdleReplaceCleanup(object sender, EventArgs e)
        {
            RhinoApp.Idle -= OnIdleReplaceCleanup;
            _replaceCleanupPending = false;
            _isReplacing = false;
            _replacementGuids = null;
        }

        // IMPORTANT: OnReplaceRhinoObject only flags _isReplacing — it does not
        // clean up DeletedGuids or perform any swap. The delete/add/undelete paths
        // below rely on _isReplacing being set to make the correct decision.

        void OnDeleteRhinoObject(object sender, RhinoObjectEventArgs e)
        {
            if (e.TheObject?.Document?.RuntimeSerialNumber != Doc.RuntimeSerialNumber)
                return;
            // While a replace is in progress only the delete of the replaced object counts.
            if (_isReplacing && _replacementGuids.Item1 != e.ObjectId) return;

            if (Guids.Remove(e.ObjectId))
            {
                // Kept in DeletedGuids so an undo, redo or undelete can return it to scope.
                DeletedGuids.Add(e.ObjectId);

                // During a replace the add that follows repairs the set.
                if (!_isReplacing) RequestPartialRefresh(e.ObjectId);

                // When only automatically adopted objects are left, drop them too.
                if (!_isReplacing && Guids.IsSubsetOf(autoAddedIds))
                {
                    foreach (var g in autoAddedIds) Guids.Remove(g);
                    autoAddedIds.Clear();
                    DeletedAutoAddedIds.Clear();
                }
            }
            // Also runs for an id that was in Guids; an adopted object can be tracked in both
            // sets.
            if (autoAddedIds.Remove(e.ObjectId))
            {
                DeletedAutoAddedIds.Add(e.ObjectId);
                if (!_isReplacing) RequestPartialRefresh(e.ObjectId);
            }
        }

        void OnAddRhinoObject(object sender, RhinoObjectEventArgs e)
        {
            if (e.TheObject?.Document?.RuntimeSerialNumber != Doc.RuntimeSerialNumber)
                return;
            // While a replace outside undo and redo is in progress, only the add of the
            // replacement counts.
            if (_isReplacing && !Doc.UndoActive && !Doc.RedoActive
                && _replacementGuids.Item2 != e.ObjectId) return;

            if (DeletedGuids.Remove(e.ObjectId))
            {
                Guids.Add(e.ObjectId);
                if (_isReplacing)
                {
                    // Marked so a running grip drag does not queue this object a second time.
                    _recentlyRefreshedByEvent.Add(e.ObjectId);
                    RequestPartialRefresh(e.ObjectId);
                }
                else RequestRefresh();
            }
            if (DeletedAutoAddedIds.Remove(e.ObjectId))
            {
                autoAddedIds.Add(e.ObjectId);
                if (_isReplacing)
                {
                    _recentlyRefreshedByEvent.Add(e.ObjectId);
                    RequestPartialRefresh(e.ObjectId);
                }
                else RequestRefresh();
            }
            // The add ends the replace; later events are handled normally.
            _isReplacing = false;
        }

        void OnUndeleteRhinoObject(object sender, RhinoObjectEventArgs e)
        {
            if (e.TheObject?.Document?.RuntimeSerialNumber != Doc.RuntimeSerialNumber)
                return;
            // During undo or redo of a replace, only the undelete of the replacement counts.
            if (_isReplacing && (Doc.UndoActive || Doc.RedoActive) && _replacementGuids.Item2 != e.ObjectId) return;

            if (DeletedGuids.Remove(e.ObjectId))
            {
                Guids.Add(e.ObjectId);
                if (_isReplacing) RequestPartialRefresh(e.ObjectId);
                else RequestRefresh();
            }
            if (DeletedAutoAddedIds.Remove(e.ObjectId))
            {
                autoAddedIds.Add(e.ObjectId);
                if (_isReplacing) RequestPartialRefresh(e.ObjectId);
                else RequestRefresh();
            }
            _isReplacing = false;
        }

        #endregion

        #endregion

        #region refresh

        // Guards the evaluation against re-entrance: a re-entrant call only raises
        // _generation, and the outer pass runs again until no newer call has arrived.
        bool _evaluating;
        int _generation;

        // One evaluation pass, repeated while a re-entrant call raised the generation
        // during the run.
        void RunEvaluation(Action<int> evaluate)
        {
            // The counter is raised before the re-entrance check, so a nested call is never lost:
            // the running loop sees run != _generation and evaluates again. For example, a call
            // during run 3 makes _generation 4, and the loop repeats once with run 4.
            _generation++;
            if (_evaluating) return;
            _evaluating = true;
            try
            {
                int run;
                do
                {
                    // Read before evaluate so a bump during the call forces another round; a bump
                    // after the read and before the while test also counts.
                    run = _generation;
                    evaluate(run);
                } while (run != _generation);
            }
            finally
            {
                // Reset in finally so an exception inside evaluate cannot leave the session
                // blocked from every later evaluation and publish.
                _evaluating = false;
            }
        }

        // Clears all dots and evaluates the source again; new numbers follow the previous
        // dots, or the dots chosen at the last provider handoff.
        public void RefreshData()
        {
            // Captured before the pass clears EvaluationDots; after a provider handoff this is the
            // list chosen by SetProvider instead (empty, or the user's dots from before the first
            // handoff), and it is consumed once.
            var previous = _numberFrom ?? EvaluationDots.ToList();
            _numberFrom = null;
            RunEvaluation(_ =>
            {
                ClearEvaluationDots();
                // Automatically adopted objects are dropped on every full refresh; the source can
                // adopt them again during Evaluate.
                foreach (var g in autoAddedIds) Guids.Remove(g);   // re-adopt from selection on re-evaluation
                autoAddedIds.Clear();

                // Renumbering happens only for a pass that was not superseded, so numbers from the
                // previous dots carry over to dots with the same key.
                if (Source.HasInput && Evaluate(null, _))
                    Renumber(EvaluationDots.ToList(), previous);
            });
            // Publish is a no-op while a pass is still running, so a re-entrant RefreshData
            // publishes only through the outermost call.
            Publish(redraw: true);
        }

        // Evaluates the requested objects without clearing the existing dots.
        public void GetData(IList<Guid> requested)
        {
            RunEvaluation(run => Evaluate(requested, run));
            // Inside a running pass the outer call redraws later through its own Publish.
            if (!_evaluating) Doc.Views.Redraw();
        }

        // [requested] - the objects to analyse, or null for the source's own input; when it
        // yields dots it becomes the tracked set.
        // [run] - the pass the call belongs to: a call re-entering while a pass runs raises the
        // counter, and these results are dropped when a newer pass has started.
        bool Evaluate(IList<Guid> requested, int run)
        {
            var newResults = new List<EdgeEvaluation>();
            bool escaped = false;
            EventHandler onEscape = (_, _) => escaped = true;
            bool showProgress = false;

            try
            {
                var analyzer = NewAnalyzer();

                // Faces that fail to load end the call as handled (true), so RefreshData still
                // renumbers; false is returned only when a newer pass superseded this one.
                if (!Source.TryLoadFaces(requested, out var faces, out var neighbours)) return true;

                Func<int, int, bool> shouldContinue = null;
                if (Source.UserEditable)
                {
                    // Progress only where the user is - a scripted interface's evaluation shows none.
                    // Escape cancels this pass.
                    RhinoApp.EscapeKeyPressed += onEscape;
                    // With one face there are only a few edges, so the meter is skipped, but the
                    // callback still runs so Escape and superseding passes can stop the analysis.
                    bool wantProgress = faces.Count > 1;   // a single surface meets few edges - no meter
                    int shown = -1;
                    shouldContinue = (edgesDone, edgesTotal) =>
                    {
                        if (wantProgress && edgesDone != shown)
                        {
                            if (!showProgress)
                            {
                                StatusBar.ShowProgressMeter(0, edgesTotal, "Edge Pairs Evaluated: ", true, true);
                                showProgress = true;
                            }
                            shown = edgesDone;
                            StatusBar.UpdateProgressMeter(edgesDone, true);
                        }
                        // Lets the meter repaint and the Escape key get through.
                        RhinoApp.Wait();
                        // Checked after RhinoApp.Wait, because Escape or a re-entrant refresh can
                        // only arrive while the wait pumps messages; returning false stops Analyze
                        // early.
                        return !escaped && run == _generation;
                    };
                }

                analyzer.Analyze(faces, neighbours, newResults, shouldContinue);
            }
            catch (Exception ex)
            {
                if (Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser) RhinoApp.WriteLine(ex.Message);
            }
            finally
            {
                RhinoApp.EscapeKeyPressed -= onEscape;
                if (showProgress) StatusBar.HideProgressMeter();
            }

            // A re-entrant call raised _generation while Analyze ran, so these results belong to
            // an older pass; the outer RunEvaluation loop repeats with the newer run number, and
            // adding them here would duplicate dots.
            if (run != _generation) return false;   // a newer pass supersedes these results

            // Numbered from zero here; RefreshData renumbers against the previous dots.
            var added = AddDots(newResults, 0);

            // The requested ids become the tracked set only when the evaluation produced at least
            // one dot; an empty result leaves Guids as it was.
            if (requested != null && added.Count > 0)
            {
                // Guids is replaced, not extended, so earlier tracked objects not in requested
                // fall out of scope.
                Guids.Clear();
                foreach (var g in requested) Guids.Add(g);
            }
            return true;
        }

        // The candidates whose bounding boxes come within DMax of the given faces; all of
        // them when the faces give no valid box.
        List<BrepFace> NearbyFaces(IEnumerable<BrepFace> faces, IEnumerable<BrepFace> candidates)
        {
            var near = BoundingBox.Empty;
            foreach (var face in faces)
                near.Union(face.GetBoundingBox(false));
            if (!near.IsValid)
                return candidates.ToList();
            near.Inflate(CurrentProfile.DMax);
            return candidates
                .Where(f => f != null && BoundingBox.Intersection(near, f.GetBoundingBox(false)).IsValid)
                .ToList();
        }

        // Re-evaluates only the dots touching the modified objects; falls back to a full
        // refresh while a pass runs or when anything goes wrong.
        internal void PartialRefresh(HashSet<Guid> modifiedGuids)
        {
            // Dot lists and indexes are being rebuilt by the running pass, so a full refresh is
            // requested; it is folded into that pass through the generation counter.
            if (_evaluating)
            {
                RefreshData();
                return;
            }
            try
            {
                // Dots with a surface on a modified object, plus dots parked for them by a drag.
                var affectedDots = new HashSet<EvalDot>();
                foreach (var dot in EvaluationDots)
                {
                    foreach (var face in dot.Surfaces)
                    {
                        if (_brepToGuid.TryGetValue(face.Brep, out var id) && modifiedGuids.Contains(id))
                        {
                            affectedDots.Add(dot);
                            break;
                        }
                    }
                }
                // Dots parked by a drag of these objects are removed and re-evaluated as well.
                affectedDots.UnionWith(TakeRestoredDragDots(modifiedGuids));

                // Tracked objects to analyse again: the modified ones and the partners of the
                // affected dots.
                var toAnalyse = new HashSet<Guid>();
                foreach (var g in modifiedGuids)
                    if (Guids.Contains(g)) toAnalyse.Add(g);
                // Partners of affected dots are analysed again too, since their dots with the
                // modified objects were removed.
                foreach (var dot in affectedDots)
                    foreach (var face in dot.Surfaces)
                        if (_brepToGuid.TryGetValue(face.Brep, out var id) && Guids.Contains(id))
                            toAnalyse.Add(id);

                foreach (var dot in affectedDots)
                {
                    Doc.ViewUserInterface.Remove(dot.UIDot);
                    EvaluationDots.Remove(dot);
                }

                // Index the modified objects against their current geometry.
                foreach (var g in modifiedGuids)
                {
                    // Copied to a list because Unregister changes the list being enumerated.
                    foreach (var brep in BrepsOf(g).ToList()) Unregister(brep);
                    var o = Doc.Objects.FindId(g);
                    // A deleted object stays unregistered, so its faces drop out of the neighbour
                    // sets below.
                    if (o == null) continue;
                    var current = ToBrep(o);
                    if (current != null) Register(current, g);
                }

                var analyzer = NewAnalyzer();
                int firstNumber = EvaluationDots.Count > 0 ? EvaluationDots.Max(d => d.id) + 1 : 0;
                var newResults = new List<EdgeEvaluation>();
                foreach (var g in toAnalyse)
                {
                    var faces = new List<BrepFace>();
                    foreach (var brep in BrepsOf(g)) faces.AddRange(brep.Faces);
                    if (faces.Count == 0)
                    {
                        // An object with no registered Brep is loaded from the document; one that
                        // still yields no faces is skipped.
                        faces = LoadFaces(new List<Guid> { g });
                        if (faces.Count == 0) continue;
                    }

                    var neighbours = new List<BrepFace>();
                    foreach (var kv in _brepToGuid)
                    {
                        // Neighbours are tracked or adopted objects other than g; registered Breps
                        // of objects outside scope are ignored.
                        if (kv.Value != g && (Guids.Contains(kv.Value) || autoAddedIds.Contains(kv.Value)))
                            neighbours.AddRange(kv.Key.Faces);
                    }
                    analyzer.Analyze(faces, NearbyFaces(faces, neighbours), newResults, null);
                }

                Renumber(AddDots(newResults, firstNumber), affectedDots);
                Publish(redraw: true);
            }
            catch (Exception ex)
            {
                if (Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
                    RhinoApp.WriteLine("PartialRefresh error: " + ex.Message);
                // On any failure the whole state is rebuilt from the source by a full refresh.
                RefreshData();
            }
        }

        #endregion
    }
}
