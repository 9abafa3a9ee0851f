/*
 * Wraps a single tree grid and forwards loading, threshold refreshes and state-preserving rebuilds
 * to it, so the grid holds both the data and the view model.
 */
using System;
using Commands.Commands.Audit3dmFile;
using System.Threading;

namespace Commands.Commands.Audit3dmFile
{
    /// <summary>
    /// Mid-level class for displaying 3dm file contents in the user interface.
    /// </summary>
    public class FileNavigatorView
    {
        public FileNavigatorTreeGridView FileNavigatorTreeGridView { get; set; }
        public AuditViewModel ViewModel
        {
            // The view model is stored on the grid rather than here, so this returns null whenever
            // the grid property has been set to null.
            get { return FileNavigatorTreeGridView?.ViewModel; }
            set
            {
                // With no grid present, the assigned view model is silently discarded.
                if (FileNavigatorTreeGridView != null)
                    FileNavigatorTreeGridView.ViewModel = value;
            }
        }

        public FileNavigatorView()
        {
            FileNavigatorTreeGridView = new FileNavigatorTreeGridView();
        }

        public void LoadFileDataStore(IProgress<int> progress, CancellationToken cancelToken)
        {
            FileNavigatorTreeGridView.LoadFileDataStore(progress, cancelToken);
        }

        public void RefreshForThreshold(long runtimeThreshold)
        {
            FileNavigatorTreeGridView.RefreshForThreshold(runtimeThreshold);
        }

        /// <summary>
        /// Refresh the grid without resetting state
        /// </summary>
        public void RebuildPreservingState()
        {
            FileNavigatorTreeGridView.RebuildPreservingState();
        }
    }
}
