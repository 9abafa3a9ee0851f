namespace Galapagos.GUI
{
    /// <summary>
    /// Settings shared by the solver's feedback controls.
    /// </summary>
    public static class GP_GUI
    {
        private static bool m_bogus = true;

        /// <summary>
        /// When true, a feedback control with nothing to show draws sample data instead (for
        /// previews of the controls); a host that feeds real data turns it off.
        /// </summary>
        public static bool UseBogusDataInGUI
        {
            get { return m_bogus; }
            set { m_bogus = value; }
        }
    }
}
