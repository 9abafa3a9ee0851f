/*
 * Wraps one FileNavigatorTreeGridView, which the constructor creates. LoadFileDataStore passes the
 * progress reporter and cancellation token straight to it. Because the property is settable,
 * replacing the grid view changes which instance the next load reaches.
 */
using System;
using System.Threading;
using System.Windows.Forms;

namespace Commands.Commands.Audit3dmFile
{
    public class FileNavigator
    {
        public FileNavigatorTreeGridView FileNavigatorTreeGridView { get; set; }

        public FileNavigator()
        {
            FileNavigatorTreeGridView = new FileNavigatorTreeGridView();
        }

        public void LoadFileDataStore(IProgress<int> progress, CancellationToken cancelToken)
        {
            FileNavigatorTreeGridView.LoadFileDataStore(progress, cancelToken);
        }
    }
}
