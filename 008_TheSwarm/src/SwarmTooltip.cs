using System;
using System.Drawing;
using System.Windows.Forms;

namespace TheSwarm
{
    /// <summary>
    /// Static-only wrapper. The whole process shares one tooltip form, so showing a new tooltip
    /// replaces the previous one.
    /// </summary>
    sealed class SwarmTooltip
    {
        /// <summary>
        /// Private so that no instances are created; all state is static.
        /// </summary>
        private SwarmTooltip()
        {
        }

        /// <summary>
        /// Runs on whichever thread first touches the class. The form and timer belong to that
        /// thread, so later calls must come from it too.
        /// </summary>
        static SwarmTooltip()
        {
            m_timer = new Timer();
            m_tooltip = new SwarmTooltipForm();
            m_timer.Tick += Timer_Tick;
        }

        /// <summary>
        /// Polls every 20 ms while a tooltip is shown. Only Alt on its own dismisses it; for
        /// example, Alt+Shift does not equal Keys.Alt.
        /// </summary>
        private static void Timer_Tick(object sender, EventArgs e)
        {
            // Dimiss if Alt is pressed.
            if (Control.ModifierKeys == Keys.Alt) Clear();
        }

        private static Point TooltipCorner
        {
            get
            {
                // Gets the tooltip's suggested corner along the bottom right of the cursor.
                Rectangle screen = Screen.FromPoint(Cursor.Position).Bounds;
                Rectangle tooltip = m_tooltip.Bounds;

                // The tooltip is placed 30 px right of the cursor, or flipped to 20 px left of it
                // if it would pass the screen edge. Example: cursor X 1800, width 337, screen
                // right 1920 gives 2167 > 1920, so X = 1800 - 20 - 337 = 1443.
                tooltip.X = Cursor.Position.X + 30;
                if (tooltip.Right > screen.Right)
                    tooltip.X = Cursor.Position.X - 20 - tooltip.Width;

                tooltip.Y = Cursor.Position.Y + 30;
                if (tooltip.Bottom > screen.Bottom)
                    tooltip.Y = Cursor.Position.Y - 20 - tooltip.Height;

                return tooltip.Location;
            }
        }

        private static Timer m_timer;
        private static SwarmTooltipForm m_tooltip;
        private static Control m_owner;
        private static Point m_point;
        private static object m_tag;

        /// <summary>
        /// Gets or sets an unspecified Tag associated with the current Tooltip.
        /// </summary>
        public static object Tag
        {
            get { return m_tag; }
            set { m_tag = value; }
        }

        /// <summary>
        /// Unconditonally dismisses any active tooltips.
        /// </summary>
        public static void Clear()
        {
            m_timer.Stop();
            // (-1, -1) marks that no tooltip position is set.
            m_point = new Point(-1, -1);
            m_owner = null;
            m_tag = null;
            if (m_tooltip != null && m_tooltip.Visible) m_tooltip.Hide();
        }
        /// <summary>
        /// Determines whether the given tag is the Tag of the current tooltip, if any.
        /// </summary>
        /// <param name="tag_test">Object to test.</param>
        /// <returns>True if the given Tag matches; otherwise, false.</returns>
        public static bool IsTag(object tag_test)
        {
            // Reference equality, because both operands are typed object.
            return m_tag == tag_test;
        }
        /// <summary>
        /// Determines whether the given control is the Owner of the current tooltip, if any.
        /// </summary>
        /// <param name="ctrl_test">Control to test.</param>
        /// <returns>True if the given Control is the Owner; otherwise, false.</returns>
        public static bool IsOwner(Control ctrl_test)
        {
            return m_owner == ctrl_test;
        }
        /// <summary>
        /// Sets the displayed tooltip to the specified strings.
        /// </summary>
        /// <param name="ownerControl">The control which owns this tooltip.</param>
        /// <param name="title">The specified title to display.</param>
        /// <param name="text">The specified description to display.</param>
        /// <param name="details">The specified details to display (optional).</param>
        /// <param name="icon">The specified icon to display (optional).</param>
        public static void SetTooltip(Control ownerControl, string title, string text, string details, Image icon)
        {
            m_timer.Stop();
            // While Alt is held, nothing is shown and the owner is left as it was.
            if (ownerControl == null || Control.ModifierKeys == Keys.Alt) return;
            else m_owner = ownerControl;

            // Set content and layout.
            m_tooltip.SuspendLayout();
            m_tooltip.lblTitle.Text = title;
            m_tooltip.lblText.Text = text;
            m_tooltip.lblDetails.Text = details;
            m_tooltip.lblIcon.Image = icon;
            m_tooltip.LayoutToolTip();

            // Resize and show.
            m_tooltip.ResumeLayout();
            // A second pass after ResumeLayout measures the wrapped text against the widths that
            // docking has settled.
            m_tooltip.LayoutToolTip();
            m_tooltip.PerformLayout();
            // The corner must be computed after layout, because TooltipCorner reads the form's
            // final size from Bounds.
            m_point = TooltipCorner;
            m_tooltip.Location = m_point;
            // Shown as owned by the control's form, so it stays above that form.
            m_tooltip.Show(ownerControl.FindForm());

            // Start timer.
            m_timer.Interval = 20;
            m_timer.Enabled = true;
        }
    }
}
