using System;

namespace Galapagos.GUI
{
    /// <summary>
    /// A range of selected generations; both indices are -1 when nothing is selected.
    /// </summary>
    public class GP_SelectedIndexEventArgs : EventArgs
    {
        private readonly int m_index0;
        private readonly int m_index1;

        public GP_SelectedIndexEventArgs(int index0, int index1)
        {
            m_index0 = index0;
            m_index1 = index1;
        }

        public int SelectedIndex0
        {
            get { return m_index0; }
        }

        public int SelectedIndex1
        {
            get { return m_index1; }
        }

        public bool IsSelection
        {
            get { return m_index0 >= 0 && m_index1 >= 0; }
        }
    }
}
