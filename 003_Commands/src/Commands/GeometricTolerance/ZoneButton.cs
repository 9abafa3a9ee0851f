/*
 * A toggle button for the projected tolerance zone symbol. Each mouse down flips Symbol between
 * Projected and None, which updates the image and raises SymbolChanged. The tooltip is fixed at
 * construction.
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
    /// Represents the projected tolerance zone.
    /// </summary>
    class ZoneButton : Button
    {
        #region Members
        ZoneSymbol m_symbol;
        #endregion

        /// <summary>
        /// Initializes a new instance of the ZoneButton class.
        /// </summary>
        public ZoneButton() : base()
        {
            // Goes through the setter, so the image is set here only if None differs from the
            // field's default.
            Symbol = ZoneSymbol.None;
            ToolTip = string.Format(Localization.LocalizeString("Projected tolerance zone symbol", 2813));
            MouseDown += OnMouseDown;
        }

        /// <summary>
        /// Gets or sets the zone symbol.
        /// </summary>
        public ZoneSymbol Symbol
        {
            get { return m_symbol; }
            set
            {
                // Repeated values are ignored, so SymbolChanged fires only on change.
                if (m_symbol != value)
                {
                    m_symbol = value;
                    Image = ZoneImage(m_symbol);
                    OnSymbolChanged(EventArgs.Empty);
                }
            }
        }

        public event EventHandler<EventArgs> SymbolChanged;
        protected virtual void OnSymbolChanged(EventArgs e)
        {
            SymbolChanged?.Invoke(this, e);
        }

        void OnMouseDown(object sender, MouseEventArgs args)
        {
            // Projected becomes None; any other value becomes Projected.
            Symbol = (ZoneSymbol.Projected == m_symbol) ? ZoneSymbol.None : ZoneSymbol.Projected;
        }
    }
}
