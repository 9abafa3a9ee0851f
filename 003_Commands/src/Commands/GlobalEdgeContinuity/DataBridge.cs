/*
 * Supplies faces for continuity evaluation from two kinds of source, and keeps one shared link
 * between the active data provider and the panel's view model. DocumentSelectionSource reads
 * object ids from a GecSession and loads their faces. When exactly one face comes back, it also
 * loads the surrounding faces and records their ids in the session. ProviderSource takes the
 * faces, the settings profile and per-property edit rights from an IGECDataProvider, and never
 * lets the user edit. GECDataBridge pushes the current provider onto the current view model
 * whenever either one is assigned.
 */
using Eto.Serialization.Xaml;
using Newtonsoft.Json;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Linq;


namespace Commands.Commands.GlobalEdgeContinuity
{
    internal sealed class DocumentSelectionSource : IEvaluationSource
    {
        private readonly GecSession _session;

        public DocumentSelectionSource(GecSession session) => _session = session;

        // Document source has no profile of its own; 
        // pair operations still resolve onto the primary session's profile
        public EvaluationSettingsProfile Settings => null;
        public bool UserEditable => true;
        public bool CanEdit(string propertyName) => true;
        /// <summary>
        /// Input exists only while the session holds at least one object id.
        /// </summary>
        public bool HasInput => _session.Guids.Count > 0;

        // Faces live on the document itself - we need to resolve the nearby faces at this point
        public bool TryLoadFaces(IList<Guid> requested,
                                 out List<BrepFace> primary,
                                 out List<BrepFace> neighbours)
        {
            // A null request means every id currently in the session. The ids are copied to a list
            // so that ids[0] can be read below.
            var ids = requested != null
                ? requested.ToList()
                : _session.Guids.ToList();

            primary = _session.LoadFaces(ids);
            neighbours = new List<BrepFace>();

            if (primary.Count == 1)  // only support a single adjacent surface
            {
                // Neighbours are looked up around the first requested id only. Every nearby id
                // found is also recorded in the session's autoAddedIds.
                neighbours = _session.LoadSurroundingFaces(ids[0], out List<Guid> nearby);
                foreach (var g in nearby)
                    _session.autoAddedIds.Add(g); // _session won't be null by definition
            }
            // Returns true even when no primary faces were loaded, so an empty selection is not
            // reported as a failure here.
            return true;
        }
    }
    internal sealed class ProviderSource : IEvaluationSource
    {
        private readonly IGECDataProvider _provider;

        public ProviderSource(IGECDataProvider provider)
        {
            _provider = provider;
            // The profile is read once here. Because Settings has no setter, a later change to
            // provider.Profile is not seen through this source.
            Settings = provider.Profile; // durable, accessed directly; nullable
        }

        public EvaluationSettingsProfile Settings { get; }
        public bool UserEditable => false;
        public bool CanEdit(string propertyName) => _provider.CanEdit(propertyName);
        public bool HasInput => true;

        public bool TryLoadFaces(IList<Guid> requested,
                                 out List<BrepFace> primary,
                                 out List<BrepFace> neighbours)
        {
            primary = null;
            neighbours = null;

            var face = _provider.Face;
            var surrounding = _provider.SurroundingBrepFaces;
            // Fails with both out lists left null when the provider has no face or no surrounding
            // breps.
            if (face == null || surrounding == null || !surrounding.Any())
                return false;

            // All faces of the provider's brep are primary, and the faces of every surrounding
            // brep are flattened into one neighbour list.
            primary = face.Faces.ToList();
            neighbours = surrounding.SelectMany(b => b.Faces).ToList();
            return true;
        }
    }
    internal class GECDataBridge
    {
        private static GECDataBridge _instance;

        private IGECDataProvider _provider;
        private GlobalEdgeContinuityViewModel _vm;

        private GECDataBridge() { }
        /// <summary>
        /// The single instance is created on first access and reused afterwards.
        /// </summary>
        public static GECDataBridge Instance => _instance ?? (_instance = new GECDataBridge());

        public IGECDataProvider Provider
        {
            get => _provider;
            set
            {
                _provider = value;
                // A view model that is already attached switches to the new provider immediately.
                if (_vm != null) _vm.DataProvider = _provider;
            }
        }

        public GlobalEdgeContinuityViewModel ViewModel
        {
            get => _vm;
            set
            {
                if (ReferenceEquals(_vm, value) && (value == null || value.DataProvider == _provider))
                    return;   // promotion (below) assigns the same VM back; runs/clears otherwise

                // The old view model is detached before the swap, so it no longer points at the
                // provider.
                if (_vm != null) _vm.DataProvider = null;
                _vm = value;
                // The provider learns of the new view model, which may be null, before that view
                // model is handed the provider.
                _provider?.NotifyGECViewModelChanged(_vm);
                if (_vm != null) _vm.DataProvider = _provider;
            }
        }
    }
}
