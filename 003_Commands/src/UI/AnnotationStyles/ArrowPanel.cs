/*
 * Builds the arrowhead page of the annotation style editor. It covers two dimension arrowheads
 * with block choices and their size, the arrow fit mode, and a checkbox for drawing the dimension
 * line between extension lines. It also covers the leader arrowhead and its size, and two clipping
 * arrowheads with their size. Every control is bound two-way to a StyleViewModel property through
 * the data context, including the block dropdowns' item lists and enabled states. The labels are
 * kept in one list so the layout can read them by position and ResizeArrowLabels can give them a
 * common width.
 */
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.PlugIns;
using Rhino.UI;
using Rhino.UI.Annotations;
using Rhino.UI.Controls;
using Rhino.UI.ObjectPropertiesPanel;
using Rhino.UI.Runtime;

namespace Commands.UI.AnnotationStyles
{
  class ArrowPanel : StyleBasePanel
  {
    /// <summary>
    /// Holds the nine row labels in display order. The layout indexes them 0 to 8 and
    /// ResizeArrowLabels walks them all, so any added or reordered entry must be matched in the
    /// layout rows.
    /// </summary>
    List<Eto.Forms.Label> labels;
    private NumericUpDownWithUnitParsing m_size_up_down;
    private DropDown m_arrow_block_dropdown1;
    private AnnotationArrowheadControl m_arrowhead_control_1;
    private DropDown m_arrow_block_dropdown2;
    private AnnotationArrowheadControl m_arrowhead_control_2;

    private DropDown m_leader_arrow_block_dropdown;
    private AnnotationArrowheadControl m_leader_arrowhead_control;
    private NumericUpDownWithUnitParsing m_leader_size_up_down;

    private NumericUpDownWithUnitParsing m_clipping_arrow_size_up_down;
    private AnnotationClippingArrowheadControl m_clipping_arrowhead_control_1;
    private AnnotationClippingArrowheadControl m_clipping_arrowhead_control_2;

    public ArrowPanel()
    : base(true)
    {
      InitializeComponents();
    }

    /// <summary>
    /// All three block dropdowns get this same fixed width of 175.
    /// </summary>
    private DropDown CreateArrowDropDown()
    {
      return new DropDown
      {
        Width = 175
      };
    }

    private void InitializeComponents()
    {
      m_size_up_down = new NumericUpDownWithUnitParsing(true);
      m_size_up_down.DecimalPlaces = 3;
      m_size_up_down.Increment = 0.1;
      m_size_up_down.BindDataContext(c => c.Value, (StyleViewModel m) => m.ArrowSize, DualBindingMode.TwoWay);
      m_arrow_block_dropdown1 = CreateArrowDropDown();
      // The three block dropdowns all draw their items from the same ArrowBlockList, while each
      // keeps its own selected index in the view model.
      m_arrow_block_dropdown1.BindDataContext(c => c.DataStore, (StyleViewModel m) => m.ArrowBlockList, DualBindingMode.TwoWay);
      m_arrow_block_dropdown1.SelectedIndexBinding.BindDataContext<StyleViewModel>(m => m.ArrowBlockListSelectedIndex1, DualBindingMode.TwoWay);
      // The enabled state follows ArrowBlockList1Enabled in the view model instead of being set
      // here.
      m_arrow_block_dropdown1.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.ArrowBlockList1Enabled, DualBindingMode.TwoWay);
      // Choosing a block for arrowhead 1 copies the index to the second dropdown, whose two-way
      // binding then writes ArrowBlockListSelectedIndex2. Changing the second dropdown leaves the
      // first untouched. The lambda reads m_arrow_block_dropdown2 only when the event fires, so it
      // uses the control created below.
      m_arrow_block_dropdown1.SelectedIndexChanged += (sender, args) =>
      {
        m_arrow_block_dropdown2.SelectedIndex = m_arrow_block_dropdown1.SelectedIndex;
      };
      m_arrowhead_control_1 = new AnnotationArrowheadControl();
      m_arrowhead_control_1.SelectedValueBinding.BindDataContext<StyleViewModel>(m => m.ArrowheadType1, DualBindingMode.TwoWay);
      m_arrow_block_dropdown2 = CreateArrowDropDown();

      m_arrow_block_dropdown2.BindDataContext(c => c.DataStore, (StyleViewModel m) => m.ArrowBlockList, DualBindingMode.TwoWay);
      m_arrow_block_dropdown2.SelectedIndexBinding.BindDataContext<StyleViewModel>(m => m.ArrowBlockListSelectedIndex2, DualBindingMode.TwoWay);
      m_arrow_block_dropdown2.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.ArrowBlockList2Enabled, DualBindingMode.TwoWay);
      m_arrowhead_control_2 = new AnnotationArrowheadControl();
      m_arrowhead_control_2.SelectedValueBinding.BindDataContext<StyleViewModel>(m => m.ArrowheadType2, DualBindingMode.TwoWay);

      var fit_arrow = new EnumDropDown<DimensionStyle.ArrowFit>();
      fit_arrow.GetText = delegate (DimensionStyle.ArrowFit v)
      {
        // Looks the value up in FixArrowDescriptions. A value with no entry gets the default pair,
        // whose null text becomes an empty string, while a value listed twice would make
        // SingleOrDefault throw.
        return StyleViewModel.FixArrowDescriptions.SingleOrDefault(kvp => kvp.Key == v).Value ?? "";
      };
      fit_arrow.SelectedValueBinding.BindDataContext<StyleViewModel>(m => m.FitArrow, DualBindingMode.TwoWay);

      var force_dimension_text_between_extensions = NewCheckBox(Localization.LocalizeString("Draw dimension line between extension lines if arrows are outside", 1120), false);
      force_dimension_text_between_extensions.CheckedBinding.BindDataContext<StyleViewModel>(m => m.ForceDimensionLineBetweenExtensionLines, DualBindingMode.TwoWay);

      m_leader_arrow_block_dropdown = CreateArrowDropDown();

      m_leader_arrow_block_dropdown.BindDataContext(c => c.DataStore, (StyleViewModel m) => m.ArrowBlockList, DualBindingMode.TwoWay);
      m_leader_arrow_block_dropdown.SelectedIndexBinding.BindDataContext<StyleViewModel>(m => m.LeaderArrowBlockListSelectedIndex, DualBindingMode.TwoWay);
      m_leader_arrow_block_dropdown.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.LeaderArrowBlockListEnabled, DualBindingMode.TwoWay);
      m_leader_arrowhead_control = new AnnotationArrowheadControl();
      m_leader_arrowhead_control.SelectedValueBinding.BindDataContext<StyleViewModel>(m => m.LeaderArrowheadType, DualBindingMode.TwoWay);
      m_leader_size_up_down = NewNumericStepper(3, 0.1);
      // Lets the leader size editor show up to six decimals.
      m_leader_size_up_down.MaximumDecimalPlaces = 6;
      m_leader_size_up_down.ValueBinding.BindDataContext<StyleViewModel>(m => m.LeaderArrowSize, DualBindingMode.TwoWay);

      m_clipping_arrow_size_up_down = new NumericUpDownWithUnitParsing(true);
      m_clipping_arrow_size_up_down.DecimalPlaces = 3;
      m_clipping_arrow_size_up_down.Increment = 0.1;
      // Bound to ClippingArrowSize the same way the first size editor is bound to ArrowSize.
      m_clipping_arrow_size_up_down.BindDataContext(c => c.Value, (StyleViewModel m) => m.ClippingArrowSize, DualBindingMode.TwoWay);
      m_clipping_arrowhead_control_1 = new AnnotationClippingArrowheadControl();
      m_clipping_arrowhead_control_1.SelectedValueBinding.BindDataContext<StyleViewModel>(m => m.ClippingArrowheadType1, DualBindingMode.TwoWay);
      m_clipping_arrowhead_control_2 = new AnnotationClippingArrowheadControl();
      m_clipping_arrowhead_control_2.SelectedValueBinding.BindDataContext<StyleViewModel>(m => m.ClippingArrowheadType2, DualBindingMode.TwoWay);

      labels = new List<Label>
      {
        NewEditControlLabel(Localization.LocalizeString("Arrowhead 1:", this, 1006)),
        NewEditControlLabel(Localization.LocalizeString("Arrowhead 2:", this, 1007)),
        NewEditControlLabel(Localization.LocalizeString("Arrow size:", this, 1008)),
        NewEditControlLabel(Localization.LocalizeString("Fit arrow:", 1894)),
        NewEditControlLabel(Localization.LocalizeString("Leader arrowhead:", this, 21)),
        NewEditControlLabel(Localization.LocalizeString("Leader arrow size:", this, 22)),
        NewEditControlLabel(Localization.LocalizeString("Clipping arrowhead 1:", 2720)),
        NewEditControlLabel(Localization.LocalizeString("Clipping arrowhead 2:", 2721)),
        NewEditControlLabel(Localization.LocalizeString("Clipping arrow size:", 3396)),
      };

      foreach(var lbl in labels)
      {
        // Double-clicking a label sets only that label's width to 90; a later ResizeArrowLabels
        // call can raise it again to the widest label.
        lbl.MouseDoubleClick += (s, e) => (s as Eto.Forms.Label).Width = 90;
      }

      // Four inner tables stack vertically: dimension arrowhead rows, the checkbox, leader rows
      // and clipping rows. Each inner table sizes its own columns, so label widths are not shared
      // across groups; ResizeArrowLabels makes them equal.
      Content = new TableLayout
      {
        Spacing = StandardLayout.Spacing,
        Padding = new Eto.Drawing.Padding(0),
        Rows =
          {
            new TableLayout
            {
              Spacing = StandardLayout.Spacing,
              Padding = new Eto.Drawing.Padding(0),
              Rows =
              {
                new TableRow (labels[0], m_arrowhead_control_1, m_arrow_block_dropdown1, null),
                new TableRow (labels[1], m_arrowhead_control_2, m_arrow_block_dropdown2, null),
                new TableRow (labels[2], m_size_up_down, null),
                new TableRow (labels[3], fit_arrow, null)
              }
            },
            new TableLayout
            {
              Spacing = StandardLayout.Spacing,
              Padding = new Eto.Drawing.Padding(0),
              Rows =
              {
                new TableRow (force_dimension_text_between_extensions, null),
              }
            },

            //leader
            new TableLayout
            {
              Spacing = StandardLayout.Spacing,
              Padding = new Eto.Drawing.Padding(0),
              Rows =
            {
              new TableRow
              {
                // An empty label 20 high acts as a spacer above the leader rows.
                Cells =
                {
                  new Label { Text = "", Height=20}
                }
              },
                new TableRow (labels[4], m_leader_arrowhead_control, m_leader_arrow_block_dropdown, null),
                new TableRow (labels[5], m_leader_size_up_down, null),
                null
              }
            },
            new TableLayout
            {
              Spacing = StandardLayout.Spacing,
              Padding = new Eto.Drawing.Padding(0),
              Rows =
            {
              new TableRow
              {
                // Same 20-high spacer, here above the clipping arrowhead rows.
                Cells =
                {
                  new Label { Text = "", Height=20}
                }
              },
                new TableRow (labels[6], m_clipping_arrowhead_control_1, null),
                new TableRow (labels[7], m_clipping_arrowhead_control_2, null),
                new TableRow (labels[8], m_clipping_arrow_size_up_down, null),
                null
              }
            }
          }
      };
    }

    /// <summary>
    /// Sets every label to the widest label's width. The list holds nine labels after construction,
    /// so Max always has values. When the widest width is zero or less, no label is changed.
    /// </summary>
    public void ResizeArrowLabels()
    {
      var label_widths = labels.Max(lbl => lbl.Width);
      if (label_widths > 0)
      {
        foreach (var lbl in labels)
          lbl.Width = label_widths;
      }
    }
  }
}
