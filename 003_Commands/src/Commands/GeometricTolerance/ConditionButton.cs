/*
 * Shows the current material condition symbol as a button image, with a tooltip naming it. Each
 * mouse down opens a menu of maximum material, least material and regardless of feature size, then
 * a separator and None. Choosing an item assigns Symbol. The setter updates the image and tooltip
 * and raises SymbolChanged.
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
    /// Represents the material condition.
    /// </summary>
    class ConditionButton : Button
    {
        #region Members
        ConditionSymbol m_symbol;
        #endregion

        /// <summary>
        /// Initializes a new instance of the ConditionButton class.
        /// </summary>
        public ConditionButton() : base()
        {
            // Uses the setter, so the image and tooltip are applied only if None differs from the
            // field's default.
            Symbol = ConditionSymbol.None;
            MouseDown += OnMouseDown;
        }

        /// <summary>
        /// Gets or sets the material condition symbol.
        /// </summary>
        public ConditionSymbol Symbol
        {
            get { return m_symbol; }
            set
            {
                // A repeated assignment is ignored, so SymbolChanged is raised only when the value
                // changes.
                if (m_symbol != value)
                {
                    m_symbol = value;
                    Image = ConditionImage(m_symbol);
                    string caption = Localization.LocalizeString("Material condition symbol ({0})", 2811);
                    // The tooltip uses ConditionToolTip, while the menu items use ConditionText
                    // for their labels.
                    string text = ConditionToolTip(m_symbol);
                    ToolTip = string.Format(caption, text);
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
            // The menu is rebuilt on every press; None sits after the separator.
            var menu = new ContextMenu
            {
                Items = {
                    CreateButtonMenuItem(ConditionSymbol.MaximumMaterialCondition),
                    CreateButtonMenuItem(ConditionSymbol.LeastMaterialCondition),
                    CreateButtonMenuItem(ConditionSymbol.RegardlessOfFeatureSize),
                    new SeparatorMenuItem(),
                    CreateButtonMenuItem(ConditionSymbol.None)
                }
            };

            // Opens the menu directly below the button.
            var p = new PointF(0, Height);
            menu.Show(this, p);
        }

        ButtonMenuItem CreateButtonMenuItem(ConditionSymbol condition)
        {
            // Tag carries the condition so OnMenuClick can recover it.
            var item = new ButtonMenuItem
            {
                Text = ConditionText(condition),
                Image = ConditionImage(condition),
                Tag = condition
            };
            item.Click += OnMenuClick;
            return item;
        }

        void OnMenuClick(object sender, EventArgs args)
        {
            // Relies on Tag holding a ConditionSymbol; assigning Symbol runs the setter's updates.
            if (sender is ButtonMenuItem btnItem)
                Symbol = (ConditionSymbol)btnItem.Tag;
        }
    }
}
