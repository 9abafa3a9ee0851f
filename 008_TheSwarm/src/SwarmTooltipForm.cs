using System;
using System.Windows.Forms;
using System.Drawing;

namespace TheSwarm
{
    /// <summary>
    /// Serves as a container for tooltip components.
    /// </summary>
    partial class SwarmTooltipForm : Form
    {
        public SwarmTooltipForm()
        {
            // The form must never take focus away from the control under the cursor.
            SetStyle(ControlStyles.Selectable, false);
            InitializeComponent();
        }

        protected override CreateParams CreateParams
        {
            get
            {
                var style = base.CreateParams;
                // NOACTIVATE keeps focus in the host window. TOOLWINDOW keeps the form off the
                // taskbar and out of Alt+Tab.
                style.ExStyle |= (int)(WindowExStyles.WS_EX_NOACTIVATE | WindowExStyles.WS_EX_TOOLWINDOW);
                return style;
            }
        }
        protected override bool ShowWithoutActivation
        {
            get { return true; }
        }

        /// <summary>
        /// The order matters. LayoutDetails sets the form height from pnlDetails.Bottom, and that
        /// value depends on the heights the header and description steps have already set.
        /// </summary>
        public void LayoutToolTip()
        {
            LayoutHeader();
            LayoutDescription();
            LayoutDetails();
        }

        private void LayoutHeader()
        {
            int titleBarHeight = 0;

            // Name the Width will be as wide as the Icon and a margin of 3 pixels and say the Height
            // will be as high as the Icon too.
            switch (lblIcon.Image == null)
            {
                case true:
                    lblIcon.Width = 0;
                    break;

                case false:
                    // Adds 3 px on each side. A 24 px icon gives width 30 and a title bar height
                    // of 30.
                    lblIcon.Width = lblIcon.Image.Width + 6;
                    titleBarHeight = lblIcon.Image.Height + 6;
                    break;
            }

            if (lblTitle.Text.Length > 0)
            {
                // The title is the title and is anchored to the Top and Left of control. Also define the Title
                // as the height as the Title Bar.
                SizeF size = lblTitle.CreateGraphics().MeasureString(lblTitle.Text, lblTitle.Font);
                // The title bar is at least as tall as the text plus 5 px. With no icon and an
                // empty title, its height is 0.
                titleBarHeight = Math.Max(titleBarHeight, Convert.ToInt32(size.Height + 5));
            }

            pnlTitlebar.Height = titleBarHeight;
        }
        private void LayoutDescription()
        {
            // If the Description is blank, clear the height of the holder.
            if (lblText.Text.Length == 0)
            {
                lblText.Height = 0;
                return;
            }

            // The description is determined by using a Graphics object that will take the current description
            // string that is assigned.
            SizeF size = lblText.CreateGraphics().MeasureString(lblText.Text, lblText.Font, lblText.Width);
            // Wrapped to the label width, plus 10 px of slack.
            lblText.Height = Convert.ToInt32(size.Height + 10);
        }
        private void LayoutDetails()
        {
            if (lblDetails.Text.Length == 0)
            {
                pnlDetails.Height = 0;
            }
            // Any further text is then placed within a label that has its height determined by using a Graphics
            // object.
            else
            {
                SizeF size = lblDetails.CreateGraphics().MeasureString(lblDetails.Text, lblDetails.Font, lblDetails.Width);
                // Padding.Vertical is 20 with the designer's Padding(10), so the details box keeps
                // its inset.
                pnlDetails.Height = Convert.ToInt32(size.Height + 5) + pnlDetails.Padding.Vertical;
            }

            // And then the height now becomes the sum of all the new heights with the width being the same as the
            // width of the tooltip. 
            Height = pnlDetails.Bottom + (Height - ClientRectangle.Height);
        }
    }
}
