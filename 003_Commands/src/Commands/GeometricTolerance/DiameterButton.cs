/*
 * A toggle button for the tolerance diameter symbol. Each mouse down switches Symbol between
 * Diameter and None, which swaps the image and raises SymbolChanged. The tooltip is fixed at
 * construction and does not depend on the symbol.
 */
using System;

using Rhino;
using Rhino.UI;

using Eto.Drawing;
using Eto.Forms;

using static Commands.Commands.GeometricTolerance.GeometricTolerance;

namespace Commands.Commands.GeometricTolerance
{
    /// <summary>
    /// Represents the tolerance diameter.
    /// </summary>
    class DiameterButton : Button
    {
        #region Members
        DiameterSymbol m_symbol;
        #endregion

        /// <summary>
        /// Initializes a new instance of the DiameterButton class.
        /// </summary>
        public DiameterButton() : base()
        {
            // Runs through the setter, so the image is set here only if None differs from the
            // field's default.
            Symbol = DiameterSymbol.None;
            ToolTip = string.Format(Localization.LocalizeString("Diameter symbol", 2812));
            MouseDown += OnMouseDown;
        }

        /// <summary>
        /// Gets or sets the diameter symbol.
        /// </summary>
        public DiameterSymbol Symbol
        {
            get { return m_symbol; }
            set
            {
                // Same-value assignments are ignored, so no spurious SymbolChanged is raised.
                if (m_symbol != value)
                {
                    m_symbol = value;
                    Image = DiameterImage(m_symbol);
                    OnSymbolChanged(EventArgs.Empty);
                }
            }
        }

        public event EventHandler<EventArgs> SymbolChanged;
        protected virtual void OnSymbolChanged(EventArgs e)
        {
            SymbolChanged?.Invoke(this, e);
        }

        void OnMouseDown(object sender, MouseEventArgs e)
        {
            // Any state other than Diameter becomes Diameter; Diameter becomes None.
            Symbol = (DiameterSymbol.Diameter == m_symbol) ? DiameterSymbol.None : DiameterSymbol.Diameter;
        }
    }
}
