/*
 * Shows a borderless, resizable, always-on-top window for match-curve options, where every control
 * reads and writes a MatchCurveViewModel supplied as the DataContext through Eto bindings. Three
 * change handlers act on that view model after the user edits it: Join and Merge cannot both stay
 * on, and Merge can only be edited when Continuity is Curvature. OK and Cancel record the outcome
 * in Result and then close the window, so callers should read Result only after the window has
 * closed.
 */
using System.Collections.Generic;
using Eto.Drawing;
using Eto.Forms;
using Commands.ViewModels;
using Rhino.Geometry;

namespace Commands.UI
{
  class MatchCurvePanel : Form
  {
    CheckBox m_merge_check;
    CheckBox m_join_check;
    CheckBox m_perp_check;
    CheckBox m_average_check;
    CheckBox m_crvgraph_check;
    CheckBox m_polygon_check;
    NumericStepper m_crvgraph_scale;

    /// <summary>
    /// Stays false unless OK was pressed, so closing the window any other way counts as a cancel.
    /// </summary>
    bool m_Result = false;
    public bool Result { get { return m_Result; } }

    public MatchCurvePanel(uint doc_sn)
    {
      WindowStyle = WindowStyle.None;
      Resizable = true;
      Topmost = true;

      // One label table serves both radio lists, so it must have an entry for every enum value
      // either list can show; a missing key would throw inside GetText.
      var typeLabels = new Dictionary<NurbsCurve.NurbsCurveEndConditionType, string>()
            {
                { NurbsCurve.NurbsCurveEndConditionType.None, Rhino.UI.Localization.LocalizeString("Nothing", 479) },
                { NurbsCurve.NurbsCurveEndConditionType.Position, Rhino.UI.Localization.LocalizeString("Position", 480) },
                { NurbsCurve.NurbsCurveEndConditionType.Tangency, Rhino.UI.Localization.LocalizeString("Tangency", 481) },
                { NurbsCurve.NurbsCurveEndConditionType.Curvature, Rhino.UI.Localization.LocalizeString("Curvature", 482) }
            };

      var label1 = new Label { Text = Rhino.UI.Localization.LocalizeString("Continuity", 483),
                               TextAlignment = TextAlignment.Left };
      var enumRadioButtonList1 = new EnumRadioButtonList<NurbsCurve.NurbsCurveEndConditionType> { Orientation = Orientation.Vertical, GetText = v => typeLabels[v] };
      // Leaves None out of the Continuity choices, so only Position, Tangency and Curvature are
      // offered there, while the Preserve list below keeps all four.
      enumRadioButtonList1.AddValue += (sender, e) =>
      {
        e.ShouldAdd = e.Value != NurbsCurve.NurbsCurveEndConditionType.None;
      };
      enumRadioButtonList1.SelectedValueBinding.BindDataContext((MatchCurveViewModel obj) => obj.Continuity);
      // Each new Continuity selection re-runs the Merge enable rule, keeping the Merge checkbox in
      // step with the chosen value.
      enumRadioButtonList1.SelectedValueChanged += (obj, e) => { ContinuityChanged(); };

      var label2 = new Label { Text = Rhino.UI.Localization.LocalizeString("Preserve", 484),
                               TextAlignment = TextAlignment.Left };
      var enumRadioButtonList2 = new EnumRadioButtonList<NurbsCurve.NurbsCurveEndConditionType> { Orientation = Orientation.Vertical, GetText = v => typeLabels[v] };
      enumRadioButtonList2.SelectedValueBinding.BindDataContext((MatchCurveViewModel obj) => obj.Preserve);

      var label3 = new Label { Text = Rhino.UI.Localization.LocalizeString("Options", 485),
                               TextAlignment = TextAlignment.Left };

      m_average_check = new CheckBox { Text = Rhino.UI.Localization.LocalizeString("Average", 486) };
      m_average_check.CheckedBinding.BindDataContext((MatchCurveViewModel obj) => obj.Average);

      m_join_check = new CheckBox { Text = Rhino.UI.Localization.LocalizeString("Join curves", 487) };
      m_join_check.CheckedBinding.BindDataContext((MatchCurveViewModel obj) => obj.Join);
      // Join and Merge each get a handler, so whichever box the user checks last stays on and the
      // other is cleared.
      m_join_check.CheckedChanged += (obj, e) => { JoinChanged(); };

      m_merge_check = new CheckBox { Text = Rhino.UI.Localization.LocalizeString("Merge curves", 488) };
      m_merge_check.CheckedBinding.BindDataContext((MatchCurveViewModel obj) => obj.Merge);
      m_merge_check.CheckedChanged += (obj, e) => { MergeChanged(); };

      m_perp_check = new CheckBox { Text = Rhino.UI.Localization.LocalizeString("Perpendicular to edge", 489) };
      m_perp_check.CheckedBinding.BindDataContext((MatchCurveViewModel obj) => obj.PerpToEdge);

      m_crvgraph_check = new CheckBox { Text = Rhino.UI.Localization.LocalizeString("Curvature graph", 2064) };
      m_crvgraph_check.CheckedBinding.BindDataContext((MatchCurveViewModel obj) => obj.ShowCurvature);
      // Only whole numbers of 50 or more can be entered for the graph scale, because no decimals
      // are allowed and the minimum is 50.
      m_crvgraph_scale = new NumericStepper { MinValue = 50, MaximumDecimalPlaces = 0 };
      m_crvgraph_scale.ValueBinding.BindDataContext((MatchCurveViewModel obj) => obj.CrvGraphScale);

      m_polygon_check = new CheckBox { Text = Rhino.UI.Localization.LocalizeString("Show curve points", 2065) };
      m_polygon_check.CheckedBinding.BindDataContext((MatchCurveViewModel obj) => obj.ShowPolygon);

      var ok_button = new Button { Text = Rhino.UI.Localization.LocalizeString("OK", 490) };
      ok_button.Click += (obj, e) =>
      {
        CloseDialog(true);
      };

      var cancel_button = new Button { Text = Rhino.UI.Localization.LocalizeString("Cancel", 491) };
      cancel_button.Click += (obj, e) =>
      {
        CloseDialog(false);
      };

      // The bare null row soaks up spare height, which keeps the button row at the bottom when the
      // window is resized; in the button row, the null cells on each side center OK and Cancel,
      // and the null cell after the scale stepper keeps it next to its checkbox.
      var table = new TableLayout
      {
        Padding = new Padding(7),
        Spacing = new Size(5, 5),
        Rows = {
          new TableRow(label1),
          new TableRow(enumRadioButtonList1),
          new TableRow(label2),
          new TableRow(enumRadioButtonList2),
          new TableRow(label3),
          new TableRow(m_average_check),
          new TableRow(m_join_check),
          new TableRow(m_merge_check),
          new TableRow(m_perp_check),

          null,

          new TableRow(new TableRow{Cells = { m_crvgraph_check, m_crvgraph_scale, null } }),
          new TableRow(m_polygon_check),

          new TableRow { Cells = {new TableLayout { Spacing = new Size(5, 5), Rows = {
                                            new TableRow(null, ok_button, cancel_button, null) }
                                          } } }
        }
      };

      Content = table;
    }//MatchCurvePanel

    /// <summary>
    /// Result is set before Close so that anything reacting to the close already sees the final
    /// value.
    /// </summary>
    private void CloseDialog(bool result)
    {
      m_Result = result;
      Close();
    }

    /// <summary>
    /// Example: with Merge on, checking Join leaves both true in the view model, so Merge is set to
    /// false and its checkbox clears through the binding. The MergeChanged call that follows then
    /// finds Merge false and changes nothing, so the two handlers cannot loop.
    /// </summary>
    public void JoinChanged()
    {
      var vm = DataContext as MatchCurveViewModel;
      if (vm != null)
      {
        if(vm.Join && vm.Merge )
        {
          // both join and merge are not allowed, so toggling merge off here (join is turned on)
          vm.Merge = false;
        }
      }
    }

    public void MergeChanged()
    {
      var vm = DataContext as MatchCurveViewModel;
      if (vm != null)
      {
        if (vm.Join && vm.Merge)
        {
          // both join and merge are not allowed, so toggling join off here (merge is turned on)
          vm.Join = false;
        }
      }
    }

    /// <summary>
    /// Only the checkbox's Enabled state changes here; the view model's Merge value is left as it
    /// is.
    /// </summary>
    public void ContinuityChanged()
    {
      var vm = DataContext as MatchCurveViewModel;
      if (vm != null)
      {
        var c = vm.Continuity;
        m_merge_check.Enabled = (c == NurbsCurve.NurbsCurveEndConditionType.Curvature);
      }
    }

  }//MatchCurvePanel
}
