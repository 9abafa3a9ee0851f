/*
 * Panel that shows either the installed-package details panel or a caption-only "no results"
 * panel. Each assignment to NoResults builds a new child panel, so the earlier content is
 * discarded.
 */
using Eto.Forms;

namespace Commands.UI
{
    class InstalledInfoPanel : Panel
    {
        public InstalledInfoPanel()
        {
            // m_no_results is still false here and CaptionText is unset, so construction always
            // shows the package details panel.
            if (NoResults)
            {
                Content = new NoSearchResultsSidePanel(CaptionText);
                return;
            }
            Content = new InstalledPackagesSidePanel();
        }

        public bool NoResults
        {
            private get { return m_no_results; }
            set
            {
                if (value)
                {
                    // CaptionText is read when NoResults is set, so assign it first or the caption
                    // will be empty.
                    Content = new NoSearchResultsSidePanel(CaptionText);
                }
                else
                {
                    Content = new InstalledPackagesSidePanel();
                }
                m_no_results = value;
            }
        }

        private bool m_no_results;

        public string CaptionText { get; set; }
    }
}
