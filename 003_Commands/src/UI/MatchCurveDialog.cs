/*
 * Builds a resizable, always-on-top Eto form whose controls bind to a MatchCurveViewModel through
 * DataContext. The caller must set that DataContext for the bindings and change handlers to do
 * anything. The change handlers keep Join and Merge from both being set and enable Merge only for
 * curvature continuity. OK and Cancel close the form and record which button was pressed in
 * Result.
 */
using Commands.ViewModels;
using Eto.Drawing;
using Eto.Forms;
using Eto.Serialization.Xaml;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.UI.Controls;
using System.Collections.Generic;

namespace Commands.UI
{
    class MatchCurveDialog : Form
    {
        /// <summary>
        /// The check boxes are fields, not locals, so that handlers outside the constructor can
        /// reach them; ContinuityChanged toggles m_merge_check.
        /// </summary>
        CheckBox m_merge_check;
        CheckBox m_join_check;
        CheckBox m_perp_check;
        CheckBox m_average_check;
        CheckBox m_crvgraph_check;
        CheckBox m_polygon_check;
        NumericStepper m_crvgraph_scale;

        public MatchCurveDialog()
        {
            WindowStyle = WindowStyle.Default;
            Resizable = true;
            Topmost = true;
            
            // Both radio lists look up their button text in this map, so an end-condition value
            // missing here would throw when its label is requested.
            var typeLabels = new Dictionary<NurbsCurve.NurbsCurveEndConditionType, string>()
            {
                { NurbsCurve.NurbsCurveEndConditionType.None, Localization.LocalizeString("Nothing", 479) },
                { NurbsCurve.NurbsCurveEndConditionType.Position, Localization.LocalizeString("Position", 480) },
                { NurbsCurve.NurbsCurveEndConditionType.Tangency, Localization.LocalizeString("Tangency", 481) },
                { NurbsCurve.NurbsCurveEndConditionType.Curvature, Localization.LocalizeString("Curvature", 482) },
            };

            var continuity_label = new Label()
            {
                Text = Localization.LocalizeString("Continuity", 483),
                TextAlignment = TextAlignment.Left,
            };


            var continuity = new EnumRadioButtonList<NurbsCurve.NurbsCurveEndConditionType>()
            {
                Orientation = Orientation.Vertical,
                GetText = (NurbsCurve.NurbsCurveEndConditionType v) => { return typeLabels[v]; },
            };
            // Drops the enum member whose integer value is zero from the continuity choices only;
            // the preserve list gets no such filter, so it offers one more option.
            continuity.AddValue += (sender, e) => { e.ShouldAdd = ((int)e.Value) != 0; };
            continuity.SelectedValueBinding.BindDataContext((MatchCurveViewModel m) => m.Continuity);
            // Each new selection re-runs ContinuityChanged, so the Merge box's enabled state
            // follows the chosen continuity.
            continuity.SelectedValueChanged += (sender, e) => { ContinuityChanged(); };


            var preserve_label = new Label()
            {
                Text = Localization.LocalizeString("Preserve", 484),
                TextAlignment = TextAlignment.Left,
            };
            var preserve = new EnumRadioButtonList<NurbsCurve.NurbsCurveEndConditionType>()
            {
                Orientation = Orientation.Vertical,
                GetText = (NurbsCurve.NurbsCurveEndConditionType v) => { return typeLabels[v]; },
            };
            preserve.SelectedValueBinding.BindDataContext((MatchCurveViewModel m) => m.Preserve);

            var options_label = new Label()
            {
                Text = Localization.LocalizeString("Options", 485),
                TextAlignment = TextAlignment.Left,
            };

            m_average_check = new CheckBox { Text = Localization.LocalizeString("Average", 486) };
            m_average_check.CheckedBinding.BindDataContext((MatchCurveViewModel m) => m.Average);

            m_join_check = new CheckBox { Text = Localization.LocalizeString("Join curves", 487) };
            m_join_check.CheckedBinding.BindDataContext((MatchCurveViewModel m) => m.Join);
            // Join and Merge each notify a handler below, and the two handlers together keep the
            // view model from having both flags set.
            m_join_check.CheckedChanged += (s, e) => JoinChanged();

            m_merge_check = new CheckBox { Text = Localization.LocalizeString("Merge curves", 488) };
            m_merge_check.CheckedBinding.BindDataContext((MatchCurveViewModel m) => m.Merge);
            m_merge_check.CheckedChanged += (s, e) => MergeChanged();

            m_perp_check = new CheckBox { Text = Localization.LocalizeString("Perpendicular to edge", 489) };
            m_perp_check.CheckedBinding.BindDataContext((MatchCurveViewModel m) => m.PerpToEdge);

            m_crvgraph_check = new CheckBox { Text = LOC.STR("Curvature graph") };
            m_crvgraph_check.CheckedBinding.BindDataContext((MatchCurveViewModel m) => m.ShowCurvature);
            // Whole numbers only, from 50 upward; no maximum is set.
            m_crvgraph_scale = new NumericStepper() { MinValue = 50, MaximumDecimalPlaces = 0 };
            m_crvgraph_scale.ValueBinding.BindDataContext((MatchCurveViewModel m) => m.CrvGraphScale);

            m_polygon_check = new CheckBox { Text = LOC.STR("Show curve points") };
            m_polygon_check.CheckedBinding.BindDataContext((MatchCurveViewModel m) => m.ShowPolygon);

            var okbutton = new Button { Text = Localization.LocalizeString("OK", 490) };
            okbutton.Click += (sender, e) => CloseDialog(true);

            var cancelbutton = new Button { Text = Localization.LocalizeString("Cancel", 491) };
            cancelbutton.Click += (s, e) => CloseDialog(false);


            Content = new TableLayout
            {
                Padding = new Padding(7),
                Spacing = new Size(5, 5),
                Rows =
				{
                    new TableRow(continuity_label),
		            new TableRow(continuity),
                    new TableRow(preserve_label),
                    new TableRow(preserve),
                    new TableRow(options_label),
                    new TableRow(m_average_check),
                    new TableRow(m_join_check),
                    new TableRow(m_merge_check),
                    new TableRow(m_perp_check),
                    null,
                    new TableRow
                    {
                        Cells =
                        {
                            m_crvgraph_check,
                            m_crvgraph_scale,
                        }
                    },
                    new TableRow(m_polygon_check),
		            new TableRow(new TableLayout
		            {
		                Spacing = new Size(5, 5),
		                Rows =
		                {
		                    new TableRow(null, okbutton, cancelbutton, null)
		                }
		            })
                }
            };
        }

        /// <summary>
        /// Starts false and is set only by CloseDialog, so closing the window from its title bar
        /// before pressing a button reads as cancelled.
        /// </summary>
        bool m_Result;
        public bool Result
        {
            get { return m_Result; }
        }

        /// <summary>
        /// The result is stored before Close so code that reacts to the form closing already sees
        /// it.
        /// </summary>
        void CloseDialog(bool result)
        {
            m_Result = result;
            this.Close();
        }

        /// <summary>
        /// Turning Join on while Merge is on clears Merge; turning Join off changes nothing. With
        /// the view model missing it does nothing.
        /// </summary>
        public void JoinChanged()
        {
            var OK = DataContext as MatchCurveViewModel;
            if (null != OK)
            {
                if (OK.Join)
                {
                    if (OK.Merge)
                        OK.Merge = false;
                }
            }
        }

        /// <summary>
        /// Mirror of JoinChanged: if Merge becomes true while Join is true, Join is cleared.
        /// Example: Join on, user checks Merge, Join goes false; the resulting JoinChanged call
        /// then sees Join false and leaves Merge alone.
        /// </summary>
        public void MergeChanged()
        {
            var OK = DataContext as MatchCurveViewModel;
            if (null != OK)
            {
                if (OK.Join)
                {
                    if (OK.Merge)
                        OK.Join = false;
                }
            }
        }

        /// <summary>
        /// Only Curvature enables Merge; choosing Tangency or Position disables the box but leaves
        /// its bound Merge value as it was.
        /// </summary>
        public void ContinuityChanged()
        {
            var OK = DataContext as MatchCurveViewModel;
            if (null != OK)
            {
                int value = (int)OK.Continuity;
                m_merge_check.Enabled = NurbsCurve.NurbsCurveEndConditionType.Curvature == OK.Continuity;
            }
        }
    }
}
