/*
 * A hidden Rhino command opens a modal test dialog for NumericUpDownWithUnitParsing and several
 * other stepper and text controls. The panel creates a view model and makes it its DataContext.
 * The editors at the top (prefix, colors, limits, check boxes) bind to the same view model
 * properties that drive the control under test, so changing a setting updates that control while
 * the dialog is open. When the dialog closes, the command compares the view model's Value with its
 * starting value and prints whether it changed.
 */
using Eto.Drawing;
using Eto.Forms;
using Eto.Serialization.Xaml;
using Newtonsoft.Json;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.PlugIns;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// The Hidden style keeps the command out of Rhino's command-name autocomplete, so it runs only
  /// when its full name is typed.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestNumericUpDownWithText : Rhino.Commands.Command
  {
    public override string EnglishName => "TestNumericUpDownWithText";

    /// <summary>
    /// The command's result is whatever ShowModal returns, so the way the user closes the dialog
    /// decides the Result reported to Rhino.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var control = new NumericUpDownWithTextPanel();

      var dialog = new CommandDialog();
      dialog.Title = "NumericUpDownWithLabel Test";
      dialog.Content = control;
      // The dialog gets the same view model instance as the panel, so bindings resolved from
      // either context see one shared state.
      dialog.DataContext = control.DataContext;
      dialog.MinimumSize = new Size(500, 600);

      // The value is read before ShowModal blocks; the tested control's Value binding writes edits
      // back into this same view model, so the comparison afterwards sees them.
      var old_value = control.ViewModel.Value;

      var result = dialog.ShowModal(RhinoEtoApp.MainWindow);

      // The comparison uses RhinoMath.EpsilonEquals with ZeroTolerance rather than exact equality.
      // Differences within that tolerance print "Value changed(False)"; anything larger prints
      // True.
      RhinoApp.WriteLine($"Value changed({!RhinoMath.EpsilonEquals(old_value, control.ViewModel.Value, RhinoMath.ZeroTolerance)})");

      return result;
    }
    /// <summary>
    /// Every property stores into its backing field through SetProperty, and the field initializers
    /// are the dialog's starting state.
    /// </summary>
    class NumericUpDownWithTextPanelViewModel : ViewModel
    {
      public Color AlternateTextColor
      {
        get => m_alternate_text_color;
        set => SetProperty(value, ref m_alternate_text_color);
      }
      Color m_alternate_text_color = Colors.DarkGreen;

      public Color InvalidTextColor
      {
        get => m_invalid_text_color;
        set => SetProperty(value, ref m_invalid_text_color);
      }
      Color m_invalid_text_color = Colors.Red;

      public Color NumericTextColor
      {
        get => m_numeric_text_color;
        set => SetProperty(value, ref m_numeric_text_color);
      }
      Color m_numeric_text_color = SystemColors.ControlText;

      /// <summary>
      /// A null prefix reads back as an empty string, so bound controls never receive null from
      /// this getter.
      /// </summary>
      public string Prefix
      {
        get => m_prefix ?? string.Empty;
        set => SetProperty(value, ref m_prefix);
      }
      string m_prefix = "Δ  ";

      public string AlternateText
      {
        // The getter maps null to an empty string in the same way as Prefix.
        get => m_alternate_text ?? string.Empty;
        set => SetProperty(value, ref m_alternate_text);
      }
      string m_alternate_text = "(varies)";

      public bool IsAlternateTextVisible
      {
        get => m_is_alternate_text_visible;
        set => SetProperty(value, ref m_is_alternate_text_visible);
      }
      bool m_is_alternate_text_visible = true;

      public double Value
      {
        get => m_value;
        set => SetProperty(value, ref m_value);
      }
      /// <summary>
      /// The starting value has more significant digits than the tested control shows (4 decimals,
      /// at most 6), so the displayed text is a rounded form of it.
      /// </summary>
      double m_value = 0.12345678901234568;

      public double MinValue
      {
        get => m_min_value;
        set => SetProperty(value, ref m_min_value);
      }
      /// <summary>
      /// The default limits span the full double range, so the tested control is in effect
      /// unbounded until the Min/Max editors change them.
      /// </summary>
      double m_min_value = double.MinValue;

      public double MaxValue
      {
        get => m_max_value;
        set => SetProperty(value, ref m_max_value);
      }
      double m_max_value = double.MaxValue;

      /// <summary>
      /// Two check boxes share this flag and it enables four controls, so either box toggles both
      /// boxes and all four controls together.
      /// </summary>
      public bool EnableChecked
      {
        get => m_enable_check_box;
        set => SetProperty(value, ref m_enable_check_box);
      }
      bool m_enable_check_box = true;

      /// <summary>
      /// This property is bound to the control's HideAlternateTextWhenValueChanges, despite the
      /// different name.
      /// </summary>
      public bool HideLabelWhenValueChanges
      {
        get => m_hide_label_when_value_changes;
        set => SetProperty(value, ref m_hide_label_when_value_changes);
      }
      bool m_hide_label_when_value_changes = true;

      public bool WantReturn
      {
        get => m_want_return;
        set => SetProperty(value, ref m_want_return);
      }
      bool m_want_return = true;

      public bool ShowStepper
      {
        get => m_show_stepper;
        set => SetProperty(value, ref m_show_stepper);
      }
      bool m_show_stepper = true;

      public bool RichTextShowAlternateText
      {
        get => m_rich_text_show_alternate_text;
        set => SetProperty(value, ref m_rich_text_show_alternate_text);
      }
      bool m_rich_text_show_alternate_text;

      public string RichTextAlternateText
      {
        get => m_rich_text_alternate_text;
        set => SetProperty(value, ref m_rich_text_alternate_text);
      }
      string m_rich_text_alternate_text = "Alternate rich text";

      public string RichTextString
      {
        get => m_rich_text_string;
        set => SetProperty(value, ref m_rich_text_string);
      }
      string m_rich_text_string = "Rich text test string";
    }

    /// <summary>
    /// Builds the test layout. The controls either bind to the ViewModel object directly or resolve
    /// it through this panel's DataContext, and both routes reach the same instance.
    /// </summary>
    class NumericUpDownWithTextPanel : Panel
    {
      public NumericUpDownWithTextPanelViewModel ViewModel { get; }

      public NumericUpDownWithTextPanel()
      {
        // The DataContext is assigned in the same expression that sets ViewModel, so every later
        // BindDataContext call resolves against this instance. The cast gives the strongly typed
        // property used by the direct Bind calls.
        ViewModel = (NumericUpDownWithTextPanelViewModel)(this.DataContext = new NumericUpDownWithTextPanelViewModel());

        var color_button_size = new Size(35, 25);

        var prefix_edit_box = new TextBox
        {
        };
        prefix_edit_box.TextBinding.BindDataContext((NumericUpDownWithTextPanelViewModel m) => m.Prefix, DualBindingMode.TwoWay);

        var invalid_color_dialog_button = new Button
        {
          Size = color_button_size
        };
        // Each color button's background tracks its view model color. A click opens a color dialog
        // that writes the chosen color back into the property by name, so the button and the
        // tested control repaint together.
        invalid_color_dialog_button.Bind(c => c.BackgroundColor, ViewModel, m => m.InvalidTextColor);
        invalid_color_dialog_button.Click += (sender, args) =>
        {
          DisplayColorDialog(nameof(NumericUpDownWithTextPanelViewModel.InvalidTextColor));
        };

        var alternate_text_edit_box = new TextBox();
        alternate_text_edit_box.Bind(c => c.Text, ViewModel, m => m.AlternateText);

        var alternate_color_dialog_button = new Button
        {
          Size = color_button_size
        };
        alternate_color_dialog_button.Bind(c => c.BackgroundColor, ViewModel, m => m.AlternateTextColor);
        alternate_color_dialog_button.Click += (sender, args) =>
        {
          DisplayColorDialog(nameof(NumericUpDownWithTextPanelViewModel.AlternateTextColor));
        };

        var numeric_color_dialog_button = new Button
        {
          Size = color_button_size
        };
        numeric_color_dialog_button.Bind(c => c.BackgroundColor, ViewModel, m => m.NumericTextColor);
        numeric_color_dialog_button.Click += (sender, args) =>
        {
          DisplayColorDialog(nameof(NumericUpDownWithTextPanelViewModel.NumericTextColor));
        };

        // The Min and Max editors feed the view model's limits, which are in turn bound to the
        // tested control's MinValue and MaxValue.
        var min_value = new NumericUpDownWithUnitParsing(true)
        {
          Increment = 0.25,
          DecimalPlaces = 4,
          WantReturn = true
        };
        min_value.Bind(c => c.Value, ViewModel, m => m.MinValue);

        // Increment, decimals and WantReturn are copied from min_value so the two limit editors
        // behave the same.
        var max_value = new NumericUpDownWithUnitParsing(true)
        {
          Increment = min_value.Increment,
          DecimalPlaces = min_value.DecimalPlaces,
          WantReturn = min_value.WantReturn
        };
        max_value.Bind(c => c.Value, ViewModel, m => m.MaxValue);

        // The delay editors do not touch the view model. Each starts from a global Rhino UI
        // setting and writes back on every ValueChanged, so the new delay applies beyond this
        // dialog. The range runs from 0.001 to 10.
        var stepper_delay_control = new NumericUpDownWithUnitParsing(true)
        {
          MinValue = 0.001,
          MaxValue = 10.0,
          DecimalPlaces = 4,
          Increment = 0.25,
          WantReturn = true,
          Value = Rhino.UI.Runtime.Settings.StepEventsDelay
        };
        stepper_delay_control.ValueChanged += (sender, args) =>
        {
          Rhino.UI.Runtime.Settings.StepEventsDelay = stepper_delay_control.Value;
        };
        // The limits and formatting are copied from the stepper delay editor; only the setting it
        // reads and writes differs.
        var changed_delay_control = new NumericUpDownWithUnitParsing(true)
        {
          MinValue = stepper_delay_control.MinValue,
          MaxValue = stepper_delay_control.MaxValue,
          DecimalPlaces = stepper_delay_control.DecimalPlaces,
          Increment = stepper_delay_control.Increment,
          WantReturn = stepper_delay_control.WantReturn,
          Value = Rhino.UI.Runtime.Settings.TextChangingEventsDelay
        };
        changed_delay_control.ValueChanged += (sender, args) =>
        {
          Rhino.UI.Runtime.Settings.TextChangingEventsDelay = changed_delay_control.Value;
        };

        var alternate_visible_check_box = new CheckBox
        {
          Text = "Show alternate text"
        };
        alternate_visible_check_box.CheckedBinding.BindDataContext((NumericUpDownWithTextPanelViewModel m) => m.IsAlternateTextVisible, DualBindingMode.TwoWay);

        var hide_alternate_check_box = new CheckBox
        {
          Text = "Hide alternate text when value changes"
        };
        hide_alternate_check_box.CheckedBinding.BindDataContext((NumericUpDownWithTextPanelViewModel m) => m.HideLabelWhenValueChanges, DualBindingMode.TwoWay);

        var want_return_check_box = new CheckBox
        {
          Text = "WantReturn"
        };
        want_return_check_box.CheckedBinding.BindDataContext((NumericUpDownWithTextPanelViewModel m) => m.WantReturn, DualBindingMode.TwoWay);

        var enabled_check_box = new CheckBox
        {
          Text = "Enable controls"
        };
        enabled_check_box.CheckedBinding.BindDataContext((NumericUpDownWithTextPanelViewModel m) => m.EnableChecked, DualBindingMode.TwoWay);

        // This is the control under test. Its increment of 1e-05 is smaller than the four
        // displayed decimals, so a single step changes the value without changing the shown text
        // until MaximumDecimalPlaces allows more digits.
        var numeric_up_down_with_unit_parsing = new NumericUpDownWithUnitParsing(true)
        {
          DecimalPlaces = 4,
          MaximumDecimalPlaces = 6,
          Increment = 1e-05
        };
        numeric_up_down_with_unit_parsing.Bind(c => c.Enabled, ViewModel, m => m.EnableChecked);
        // Value is the only property of this control bound through the DataContext; the rest bind
        // to the ViewModel object directly.
        numeric_up_down_with_unit_parsing.BindDataContext(c => c.Value, (NumericUpDownWithTextPanelViewModel m) => m.Value);
        numeric_up_down_with_unit_parsing.Bind(c => c.MinValue, ViewModel, m => m.MinValue);
        numeric_up_down_with_unit_parsing.Bind(c => c.MaxValue, ViewModel, m => m.MaxValue);
        numeric_up_down_with_unit_parsing.Bind(c => c.Prefix, ViewModel, m => m.Prefix);
        numeric_up_down_with_unit_parsing.Bind(c => c.InvalidTextColor, ViewModel, m => m.InvalidTextColor);
        numeric_up_down_with_unit_parsing.Bind(c => c.AlternateTextColor, ViewModel, m => m.AlternateTextColor);
        numeric_up_down_with_unit_parsing.Bind(c => c.NumericTextColor, ViewModel, m => m.NumericTextColor);
        numeric_up_down_with_unit_parsing.Bind(c => c.AlternateText, ViewModel, m => m.AlternateText);
        numeric_up_down_with_unit_parsing.Bind(c => c.IsAlternateTextVisible, ViewModel, m => m.IsAlternateTextVisible);
        numeric_up_down_with_unit_parsing.Bind(c => c.HideAlternateTextWhenValueChanges, ViewModel, m => m.HideLabelWhenValueChanges);
        numeric_up_down_with_unit_parsing.Bind(c => c.WantReturn, ViewModel, m => m.WantReturn);
        // All four event handlers capture this one counter, so their log lines share a single
        // increasing sequence. For example, one click on the stepper could print "0->Stepping
        // started..." and then "1->Stepping complete!!!!".
        var writeline = 0;
        numeric_up_down_with_unit_parsing.SteppingStarted += (sender, args) =>
        {
          RhinoApp.WriteLine("{0}->Stepping started...", writeline++);
        };
        numeric_up_down_with_unit_parsing.SteppingDone += (sender, args) =>
        {
          RhinoApp.WriteLine("{0}->Stepping complete!!!!", writeline++);
        };
        numeric_up_down_with_unit_parsing.TextChangingStarted += (sender, args) =>
        {
          RhinoApp.WriteLine("{0}->TextChanged started...", writeline++);
        };
        numeric_up_down_with_unit_parsing.TextChangingDone += (sender, args) =>
        {
          RhinoApp.WriteLine("{0}->TextChanged complete!!!!", writeline++);
        };
        var text_label = new Label();
        // text_label mirrors the raw text on every keystroke, while value_label changes only on
        // ValueChanged. Comparing the two shows when the parsed value lags the typed text under
        // the selected update mode.
        numeric_up_down_with_unit_parsing.TextChanged += (sender, args) =>
        {
          text_label.Text = numeric_up_down_with_unit_parsing.Text;
        };
        var value_label = new Label();
        numeric_up_down_with_unit_parsing.ValueChanged += (sender, args) =>
        {
          // InvariantCulture keeps "." as the decimal separator in the label whatever the user's
          // locale.
          value_label.Text = numeric_up_down_with_unit_parsing.Value.ToString(System.Globalization.CultureInfo.InvariantCulture);
        };

        // A plain NumericStepper with no bindings, placed next to the tested control for
        // side-by-side comparison.
        var numeric_stepper_edit_box = new NumericStepper
        {
          DecimalPlaces = 4,
          MaximumDecimalPlaces = 6,
          Increment = 1.0
        };

        var enable_by_p10_check_box = new CheckBox
        {
          Text = "Enable order of magnitude control"
        };
        // This check box is bound to EnableChecked like the "Enable controls" box, so the two
        // mirror each other.
        enable_by_p10_check_box.CheckedBinding.BindDataContext((NumericUpDownWithTextPanelViewModel m) => m.EnableChecked, DualBindingMode.TwoWay);

        var magnitude_stepper = new NumericUpDownByOrderOfMagnitude();
        magnitude_stepper.SetBaseValue(2);
        magnitude_stepper.Bind(c => c.Enabled, ViewModel, m => m.EnableChecked);

        var generic_text_stepper = new TextStepper
        {
          TextColor = Colors.Yellow,
          BackgroundColor = Colors.Red,
          Text = "Generic TextStepper control, should have yellow text on a red background"
        };
        // No editor in the dialog changes ShowStepper, so the stepper keeps the view model's
        // initial value.
        generic_text_stepper.Bind(c => c.ShowStepper, ViewModel, m => m.ShowStepper);
        generic_text_stepper.Bind(c => c.Enabled, ViewModel, m => m.EnableChecked);

        var masked_text_box = new MaskedTextBox(new FixedMaskedTextProvider("FixedPrefix "))
        {
          PlaceholderText = "PlaceholderText",
          ShowPlaceholderWhenEmpty = true,
          TextAlignment = TextAlignment.Right
        };
        masked_text_box.Bind(c => c.Enabled, ViewModel, m => m.EnableChecked);

        // The item order here must match the case numbers in the SelectedIndexChanged switch
        // below.
        var update_mode_radio_buttons = new RadioButtonList
        {
          Orientation = Orientation.Vertical,
          Items = { "OnValueChange", "OnEnterOrLoseFocus", "WhenDoneChanging" },
          SelectedIndex = 0
        };

        // The handler is attached after the initializer sets index 0, so that initial selection
        // does not run it. The tested control keeps its own update mode until the user picks one.
        update_mode_radio_buttons.SelectedIndexChanged += (sender, args) =>
        {
          switch (update_mode_radio_buttons.SelectedIndex)
          {
            case 1:
              numeric_up_down_with_unit_parsing.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnEnterOrLoseFocus;
              break;
            case 2:
              numeric_up_down_with_unit_parsing.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.WhenDoneChanging;
              break;
            // Index 0, and any index not listed such as -1 when nothing is selected, falls back to
            // OnValueChange.
            default:
              numeric_up_down_with_unit_parsing.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnValueChange;
              break;
          }
        };

        // Settings sit above the tested controls, and each demonstrated control is preceded by a
        // separator naming its type.
        this.Content = new StackLayout
        {
          Padding = new Padding(5),
          Spacing = 5,
          HorizontalContentAlignment = HorizontalAlignment.Stretch,
          Items =
          {
            // Colors
            new TableLayout
            {
              Padding = new Padding(0),
              Spacing = new Size(5, 5),
              Rows =
              {
                new TableRow(new Label {Text = "Prefix text: "}, prefix_edit_box, null),
                new TableRow(new Label {Text = "Alternate Text: "}, alternate_text_edit_box, alternate_color_dialog_button),
                new TableRow(new Label {Text = "Invalid text: "}, null, invalid_color_dialog_button),
                new TableRow(new Label {Text = "Numeric text: "}, null, numeric_color_dialog_button)
              }
            },
            // Delays
            new TableLayout
            {
              Padding = new Padding(0),
              Spacing = new Size(5, 5),
              Rows =
              {
                new TableRow(new Label {Text = "Min value: "}, new TableCell(min_value, true), new Label {Text = "Max value: "}, new TableCell(max_value, true)),
                new TableRow(new Label {Text = "Stepper delay: "}, new TableCell(stepper_delay_control, true), new Label {Text = "Text changed delay: " }, new TableCell(changed_delay_control, true))
              }
            },
            // Check boxes
            alternate_visible_check_box,
            hide_alternate_check_box,
            want_return_check_box,
            enabled_check_box,
            // Update value mode
            new Label { Text = "Update value mode:" },
            update_mode_radio_buttons,
            // Controls
            NewControlSeparator(numeric_up_down_with_unit_parsing),
            numeric_up_down_with_unit_parsing,
            numeric_stepper_edit_box,
            // Message
            new StackLayout
            {
              Orientation = Orientation.Horizontal,
              Spacing = 0,
              Items =
              {
                new Label {Text = "Text="},
                text_label,
                new Label {Text="  Value="},
                value_label
              }
            },
            NewControlSeparator(magnitude_stepper),
            enable_by_p10_check_box,
            magnitude_stepper,
            NewControlSeparator(generic_text_stepper),
            generic_text_stepper,
            NewControlSeparator(masked_text_box),
            masked_text_box
          }
        };
      }

      /// <summary>
      /// The separator text is the control's runtime full type name, so it names the actual class
      /// even if a subclass is passed in.
      /// </summary>
      LabelSeparator NewControlSeparator(Control control)
      {
        return new LabelSeparator
        {
          Text = control.GetType().FullName
        };
      }

      /// <summary>
      /// Looks up the property by name via reflection and returns silently unless it has both a
      /// public getter and a public setter, since GetGetMethod and GetSetMethod without arguments
      /// return only public accessors.
      /// </summary>
      void DisplayColorDialog(string propertyName)
      {
        var property_info = ViewModel?.GetType().GetProperty(propertyName);
        var get_method_info = property_info?.GetGetMethod();
        var set_method_info = property_info?.GetSetMethod();
        if (get_method_info is null || set_method_info is null)
        {
          return;
        }
        // The cast assumes the property is of type Color; all three callers pass Color properties
        // through nameof.
        var color = (Color)get_method_info.Invoke(ViewModel, null);
        var dialog = new ColorDialog {Color = color};
        // Each ColorChanged writes through the setter right away, so the bound button and the
        // control under test update while the dialog is still open.
        dialog.ColorChanged += (sender, args) =>
        {
          set_method_info.Invoke(ViewModel, new object[] {dialog.Color});
        };
        // The color dialog is parented to this panel's window so it appears over the test dialog.
        dialog.ShowDialog(ParentWindow);
      }
    }
  }
}
