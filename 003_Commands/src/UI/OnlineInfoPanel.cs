/*
 * Panel that shows either the online-package details panel or a caption-only "no results" panel.
 * Each assignment to NoResults builds a new child panel and drops the previous one.
 */
using Eto.Forms;

namespace Commands.UI
{
    class OnlineInfoPanel : Panel
    {
        public OnlineInfoPanel()
        {
            // m_no_results is false during construction, so the online details panel is always
            // shown first.
            if (NoResults)
            {
                Content = new NoSearchResultsSidePanel(CaptionText);
                return;
            }
            Content = new OnlinePackagesSidePanel();
        }

        public bool NoResults
        {
            private get { return m_no_results; }
            set
            {
                if (value)
                {
                    // Uses CaptionText as it is at this moment, so set it before setting NoResults
                    // to true.
                    Content = new NoSearchResultsSidePanel(CaptionText);
                }
                else
                {
                    Content = new OnlinePackagesSidePanel();
                }
                m_no_results = value;
            }
        }

        private bool m_no_results;

        public string CaptionText { get; set; }
    }
}
