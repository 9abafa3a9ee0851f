/*
 * Shows the current geometric characteristic symbol as a button image, with a tooltip that names
 * it. Each mouse down builds a context menu of every characteristic, grouped by type: location,
 * orientation, form, profile, runout, then the None group, with separators between groups. Picking
 * an item assigns Symbol. The Symbol setter refreshes the image and tooltip and then raises
 * SymbolChanged. Images, texts and grouping come from the static GeometricTolerance helpers.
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
    /// Represents the geometric characteristic.
    /// </summary>
    class CharacteristicButton : Button
    {
        #region Members
        /// <summary>
        /// Backing field for Symbol; it is written only through the Symbol setter.
        /// </summary>
        CharacteristicSymbol m_symbol;
        #endregion

        /// <summary>
        /// Initializes a new instance of the CharacteristicButton class.
        /// </summary>
        public CharacteristicButton() : base()
        {
            // Goes through the setter, so the image and tooltip are set here only if None differs
            // from the field's default value.
            Symbol = CharacteristicSymbol.None;
            MouseDown += OnMouseDown;
        }

        /// <summary>
        /// Gets or sets the geometric characteristic symbol.
        /// </summary>
        public CharacteristicSymbol Symbol
        {
            get { return m_symbol; }
            set
            {
                // Assigning the current symbol again does nothing, so SymbolChanged fires only on
                // a real change.
                if (m_symbol != value)
                {
                    m_symbol = value;
                    Image = CharacteristicImage(m_symbol);
                    // The localized caption's {0} placeholder receives the symbol's display text
                    // on the next lines.
                    string caption = Localization.LocalizeString("Geometric characteristic symbol ({0})", 2810);
                    string text = CharacteristicText(m_symbol);
                    ToolTip = string.Format(caption, text);
                    // Raised last, so handlers already see the new image and tooltip.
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
            // A fresh menu is built on every press, so items always match the current helper
            // lists.
            var menu = new ContextMenu();

            foreach (var item in CharacteristicsByType(CharacteristicType.Location))
                menu.Items.Add(CreateButtonMenuItem(item));

            menu.Items.Add(new SeparatorMenuItem());

            foreach (var item in CharacteristicsByType(CharacteristicType.Orientation))
                menu.Items.Add(CreateButtonMenuItem(item));

            menu.Items.Add(new SeparatorMenuItem());

            foreach (var item in CharacteristicsByType(CharacteristicType.Form))
                menu.Items.Add(CreateButtonMenuItem(item));

            menu.Items.Add(new SeparatorMenuItem());

            foreach (var item in CharacteristicsByType(CharacteristicType.Profile))
                menu.Items.Add(CreateButtonMenuItem(item));

            menu.Items.Add(new SeparatorMenuItem());

            foreach (var item in CharacteristicsByType(CharacteristicType.Runout))
                menu.Items.Add(CreateButtonMenuItem(item));

            menu.Items.Add(new SeparatorMenuItem());

            foreach (var item in CharacteristicsByType(CharacteristicType.None))
                menu.Items.Add(CreateButtonMenuItem(item));

            // Anchors the menu at the button's lower-left corner so it opens just below the
            // button.
            var p = new PointF(0, Height);
            menu.Show(this, p);
        }

        ButtonMenuItem CreateButtonMenuItem(CharacteristicSymbol characteristic)
        {
            // Tag stores the symbol so the shared click handler can read it back without a lookup.
            var item = new ButtonMenuItem
            {
                Text = CharacteristicText(characteristic),
                Image = CharacteristicImage(characteristic),
                Tag = characteristic
            };
            item.Click += OnMenuClick;
            return item;
        }

        void OnMenuClick(object sender, EventArgs args)
        {
            // The cast depends on Tag being set in CreateButtonMenuItem; the assignment then
            // triggers the setter's image, tooltip and event updates.
            if (sender is ButtonMenuItem menuItem)
                Symbol = (CharacteristicSymbol)menuItem.Tag;
        }
    }
}
