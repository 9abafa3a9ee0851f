using Rhino;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using System.Threading.Tasks;

namespace Commands.Commands.Audit3dmFile
{
    // ViewModel holds the current audit state and exposes it to the DockPanel UserControls.
    public class AuditViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// The auditor is never null because the constructor throws otherwise. Most members forward
        /// to it.
        /// </summary>
        private readonly FileAuditor m_auditor;
        private bool m_auditThisDocument;
        private Guid? m_selectedEntryId;
        private long m_runtimeSmallerItemsThreshold;
        private SizeFormat m_sizeFormat;
        /// <summary>
        /// Owns the token source for the current details fill. It is replaced on each start and set
        /// to null, then disposed, by CancelDetailsFill.
        /// </summary>
        private CancellationTokenSource m_detailsFillCts;
        /// <summary>
        /// Non-null only for a file-path fill. ReleaseFileAndReset uses it to delay the auditor
        /// reset until the worker has finished.
        /// </summary>
        private Task m_detailsFillTask;

        // Commit the size-threshold params so we can re-run smaller-items
        // whenever the layer organization changes.
        private int m_minClickableSize;
        private double m_minDrawableArea;
        /// <summary>
        /// Until ComputeSmallerItems has been called once, a layer-organization change does not
        /// recompute smaller items.
        /// </summary>
        private bool m_smallerItemsParamsSet;

        // Ordered Rhino object selection, set via SetLastRhinoSelectedIds.
        private readonly System.Collections.Generic.List<Guid> m_lastRhinoSelectedIds =
            new System.Collections.Generic.List<Guid>();

        public event PropertyChangedEventHandler PropertyChanged;

        public event Action<Guid?, object> SelectedEntryChanged;

        // Fired when the runtime smaller-items threshold changes so observers
        // can reconcile their local widgets with the authoritative value.
        public event Action<long> RuntimeThresholdChanged;

        // Cross-tab expand signal, separate from SelectedEntryChanged.
        public event Action<Guid> ExpandChanged;

        // Like ExpandChanged but for explicit expand requests.
        public event Action<Guid> ExpandRequested;

        // Restricted-mode expansion root. When non-null, panels interpret their
        // "expand all"/expand-on-select behavior as "expand only descendants of
        // this roots id" instead of every reachable node of the graph.
        public event Action<Guid?> ExpandRootChanged;

        public event Action<Guid> RevealEntryRequested;

        // Fires once per entry when background details filling populates its
        // properties.
        public event Action<Guid> EntryDetailsUpdated;

        // Fires when the display size format changes so all panels can refresh.
        public event Action SizeFormatChanged;

        // Fires after details filling reports a changed layer organization.
        public event Action LayerOrganizationChanged;

        public AuditViewModel(FileAuditor auditor)
        {
            m_auditor = auditor ?? throw new ArgumentNullException(nameof(auditor));
        }

        public List<AuditEntry> AuditEntries => m_auditor.AuditEntries;

        public AuditArchiveInfo ArchiveInfo => m_auditor.ArchiveInfo;

        public string AuditTextLog => m_auditor.AuditTextLog;

        // Forward to the auditor.
        public bool OrganizeObjectTableByLayer
        {
            get => m_auditor.OrganizeObjectTableByLayer;
            set => m_auditor.OrganizeObjectTableByLayer = value;
        }


        public System.Collections.Generic.HashSet<System.Guid> SmallerItemsIds =>
            m_auditor.SmallerItemsIds;

        public System.Collections.Generic.Dictionary<System.Guid, System.Collections.Generic.List<System.Guid>> SmallerItemsChildIds =>
            m_auditor.SmallerItemsChildIds;

        public System.Collections.Generic.Dictionary<System.Guid, System.Guid> ParentToSmallerItemsId =>
            m_auditor.ParentToSmallerItemsId;

        public List<AuditEntry> GetObjectTableOrganizedByLayer() =>
            m_auditor.GetObjectTableOrganizedByLayer();

        public AuditEntry FindSyntheticLayerEntry(Guid id) =>
            m_auditor.FindSyntheticLayerEntry(id);

        public AuditEntry FindAuditEntryById(Guid id) =>
            m_auditor.FindAuditEntryById(id);

        // Object IDs that reference any of the named render-material instance
        // IDs.
        public System.Collections.Generic.IReadOnlyCollection<System.Guid> GetObjectIdsUsingRenderMaterials(
            System.Collections.Generic.IEnumerable<System.Guid> renderMaterialInstanceIds) =>
            m_auditor.GetObjectIdsUsingRenderMaterials(renderMaterialInstanceIds);

        // Remember the parameters and compute SmallerItemsIds on the auditor.
        public void ComputeSmallerItems(int minClickableSize, double minDrawableArea)
        {
            // The parameters are stored before the compute call so that
            // RaiseLayerOrganizationChanged can replay the same values later.
            m_minClickableSize = minClickableSize;
            m_minDrawableArea = minDrawableArea;
            m_smallerItemsParamsSet = true;
            m_auditor.ComputeSmallerItems(minClickableSize, minDrawableArea);
        }

        public bool AuditThisDocument
        {
            get => m_auditThisDocument;
            set
            {
                if (m_auditThisDocument == value) return;
                m_auditThisDocument = value;
                OnPropertyChanged(nameof(AuditThisDocument));
            }
        }

        public Guid? SelectedEntryId => m_selectedEntryId;

        public System.Collections.Generic.IReadOnlyList<Guid> LastRhinoSelectedIds =>
            m_lastRhinoSelectedIds;

        /// <summary>
        /// Replaces the list instead of merging into it. Passing null leaves it empty, and the
        /// order of the ids is kept.
        /// </summary>
        public void SetLastRhinoSelectedIds(System.Collections.Generic.IEnumerable<Guid> ids)
        {
            m_lastRhinoSelectedIds.Clear();
            if (ids != null) m_lastRhinoSelectedIds.AddRange(ids);
        }

        // Kept as a plain property (not full INotifyPropertyChanged); observers
        // subscribe to RuntimeThresholdChanged.
        public long RuntimeSmallerItemsThreshold
        {
            get => m_runtimeSmallerItemsThreshold;
            set
            {
                if (m_runtimeSmallerItemsThreshold == value) return;
                m_runtimeSmallerItemsThreshold = value;
                RuntimeThresholdChanged?.Invoke(value);
            }
        }

        public SizeFormat CurrentSizeFormat
        {
            get => m_sizeFormat;
            set
            {
                if (m_sizeFormat == value) return;
                m_sizeFormat = value;
                SizeFormatChanged?.Invoke();
            }
        }

        // Id-based selection; raises SelectedEntryChanged so other tabs stay in sync.
        public void SetSelectedEntry(Guid? id, object source)
        {
            // Re-selecting the same id, including null, raises nothing. This stops panels that set
            // the selection while handling the event from echoing it back to each other.
            if (m_selectedEntryId == id) return;
            m_selectedEntryId = id;
            SelectedEntryChanged?.Invoke(id, source);
        }

        // Broadcast an expand signal for the referenced entry to all panels.
        public void NotifyExpand(Guid id)
        {
            ExpandChanged?.Invoke(id);
        }

        // Request that row-expansion happen (not just selection).
        public void RequestExpand(Guid id)
        {
            ExpandRequested?.Invoke(id);
        }

        // Request that panels reveal the referenced entry.
        public void NotifyRevealEntry(Guid id)
        {
            RevealEntryRequested?.Invoke(id);
        }

        public void NotifyExpandRootChanged(Guid? rootId)
        {
            ExpandRootChanged?.Invoke(rootId);
        }

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public string FormatSize(long bytes)
        {
            switch (CurrentSizeFormat)
            {
                case SizeFormat.Auto:
                    return FormatSizeAuto(bytes);
                case SizeFormat.Kilobytes:
                    // The fixed units use powers of 1000, not 1024. For example, 1,500,000 bytes
                    // in Megabytes shows as "1.50".
                    return string.Format("{0:N2}", bytes / 1_000.0);
                case SizeFormat.Megabytes:
                    return string.Format("{0:N2}", bytes / 1_000_000.0);
                case SizeFormat.Gigabytes:
                    return string.Format("{0:N2}", bytes / 1_000_000_000.0);
                case SizeFormat.Bytes:
                default:
                    return string.Format("{0:N0}", bytes);
            }
        }

        private static string FormatSizeAuto(long bytes)
        {
            // The thresholds are also decimal. 999 bytes shows as "999 B", 1,500 shows as "2 KB"
            // because N0 rounds, and 2,500,000 shows as "2.5 MB". A negative value always falls
            // through to bytes.
            if (bytes >= 1_000_000_000L)
                return string.Format(Rhino.UI.Localization.LocalizeString("{0:N1} GB", 146), bytes / 1_000_000_000.0);
            else if (bytes >= 1_000_000L)
                return string.Format(Rhino.UI.Localization.LocalizeString("{0:N1} MB", 725), bytes / 1_000_000.0);
            else if (bytes >= 1_000L)
                return string.Format(Rhino.UI.Localization.LocalizeString("{0:N0} KB", 733), bytes / 1_000.0);
            else
                return string.Format(Rhino.UI.Localization.LocalizeString("{0:N0} B", 735), bytes);
        }

        /// <summary>
        /// Fills in per-component details for every entry.
        ///
        /// Live-document path (openDoc != null): runs synchronously on the
        /// calling thread.
        ///
        /// File path (openDoc == null): runs as a background task that can be
        /// cancelled with CancelDetailsFill.
        ///
        /// Progress reports are raised as EntryDetailsUpdated through the
        /// SynchronizationContext captured when the Progress is constructed.
        /// </summary>
        public void StartDetailsFill(RhinoDoc openDoc)
        {
            // Cancel any prior fill. The old worker's progress callback
            // self-guards via the token check below.
            CancelDetailsFill();

            m_detailsFillCts = new CancellationTokenSource();
            var token = m_detailsFillCts.Token;

            // Progress<T> posts to the context captured here, so construct it on the UI thread for
            // events to reach the UI.
            var progress = new Progress<Guid>(id =>
            {
                if (token.IsCancellationRequested) return;
                EntryDetailsUpdated?.Invoke(id);
            });
            // Capture the sync context once so the post-completion notify
            // below doesn't depend on the thread the background Task
            // completes on.
            var uiContext = System.Threading.SynchronizationContext.Current;

            // The live-document path fills in details on the calling thread and blocks until done.
            // No task is kept, so a reset is never deferred for it.
            if (openDoc != null)
            {
                // Live-doc path: synchronous.
                m_detailsFillTask = null;
                m_auditor.FillInDetails(openDoc, progress, token);
                if (!token.IsCancellationRequested && m_auditor.LayerOrganizationChanged)
                {
                    // Even on the synchronous path the raise is posted, not called directly, so
                    // that subscribers run after the progress callbacks queued earlier. The token
                    // is checked again because a cancel can arrive before the post runs.
                    if (uiContext != null)
                        uiContext.Post(_ =>
                        {
                            if (!token.IsCancellationRequested)
                                RaiseLayerOrganizationChanged();
                        }, null);
                    else
                        RaiseLayerOrganizationChanged();
                }
            }
            else
            {
                // File path: background task. Capture the Task so the auditor
                // is only reset after it completes.
                m_detailsFillTask = Task.Run(() =>
                {
                    try
                    {
                        m_auditor.FillInDetails(null, progress, token);

                        // Notify that the resolved layer organization is
                        // available; errors here must not crash the worker.
                        if (token.IsCancellationRequested || !m_auditor.LayerOrganizationChanged)
                            return;

                        // With no sync context, as on a plain thread, the raise happens on the
                        // worker thread, and subscribers must handle that.
                        if (uiContext != null)
                            uiContext.Post(_ =>
                            {
                                if (!token.IsCancellationRequested)
                                    RaiseLayerOrganizationChanged();
                            }, null);
                        else
                            RaiseLayerOrganizationChanged();
                    }
                    catch (Exception ex)
                    {
                        Rhino.RhinoApp.WriteLine(ex.Message);
                    }
                }, token);
            }
        }

        /// <summary>
        /// The order matters. The cache is cleared before smaller items are recomputed, and both
        /// happen before subscribers are notified, so handlers always see the new organization.
        /// </summary>
        private void RaiseLayerOrganizationChanged()
        {
            // Invalidate the layer-organization cache before notifying
            // subscribers.
            m_auditor.InvalidateLayerOrganizationCache();
            // Re-apply the last-committed Smaller Items params against the new
            // organization.
            if (m_smallerItemsParamsSet)
                m_auditor.ComputeSmallerItems(m_minClickableSize, m_minDrawableArea);
            LayerOrganizationChanged?.Invoke();
        }

        public void CancelDetailsFill()
        {
            // The field is cleared before cancelling so that a call made again during Cancel finds
            // null and returns. Cancel can throw from registered callbacks, and that is ignored so
            // Dispose still runs.
            var src = m_detailsFillCts;
            m_detailsFillCts = null;
            if (src == null) return;

            try { src.Cancel(); } catch { /* ignore */ }
            src.Dispose();
        }

        /// <summary>
        /// Cancel any in-flight background fill and reset the auditor. If the
        /// fill is still running, this waits for it to finish and then resets
        /// on the calling thread; otherwise it happens immediately.
        /// </summary>
        public void ReleaseFileAndReset()
        {
            // Capture and clear m_detailsFillTask first.
            var task = m_detailsFillTask;
            // The task is taken before CancelDetailsFill, so that a StartDetailsFill made later
            // cannot have its task reset by this call.
            m_detailsFillTask = null;

            CancelDetailsFill();

            // A fill that has finished, or a synchronous one, is reset here on the calling thread.
            if (task == null || task.IsCompleted)
            {
                m_auditor.Reset();
                return;
            }

            // Reset the auditor after the worker exits, on the calling thread.
            try { task.Wait(); } catch (AggregateException) { /* cancelled or faulted */ }
            m_auditor.Reset();
        }
    }
}
