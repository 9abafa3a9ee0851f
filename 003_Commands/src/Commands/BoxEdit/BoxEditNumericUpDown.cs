/*
 * Presents one numeric field of a box-editing panel and keeps it in step with a
 * BoxEditNumericUpDownViewModel. Bindings carry state one way from the view model into the
 * control, and user edits travel back only through ValueChanged into the view model's Set.
 * Keystrokes mark the view model as holding typed input. Losing focus, or a text change that
 * leaves the number unchanged, asks the parent view model to commit that input. While loaded, the
 * control listens to the parent for unit and decimal-place changes and reformats itself.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.Commands.BoxEdit;

sealed class BoxEditNumericUpDown : NumericUpDownWithUnitParsing
{
  /// <summary>
  /// Value seen at the previous provider text change. It starts as NaN, so the first change with a
  /// real value counts as a value change.
  /// </summary>
  double m_last_text_changed_value = double.NaN;

  public BoxEditNumericUpDown(BoxEditNumericUpDownViewModel vm)
    : base(true)
  {
    Attach(vm);

    Size = new Size(80, -1);
    MinValue = float.MinValue;
    MaxValue = float.MaxValue;
    AlternateText = Localization.LocalizeString("Varies", 833);

    // Every binding in Attach is one-way, so this handler is the only path from the control back
    // to the view model.
    ValueChanged += (sender, args) => { vm.Set(Value); };

    WantReturnInPanel = false;
    
    UseDistanceDisplayMode = true;

    KeyDown += OnKeyDownHandler;

    UnitParsingProvider.TextChanged += OnProviderTextChanged;

    IncrementChanged += (sender, args) => { UpdateMaximumDecimalPlaces(); };

    UpdateMaximumDecimalPlaces();
  }

  void OnProviderTextChanged(object sender, EventArgs e)
  {
    //If the value has changed, this text change is likely due to
    //a significant digit being removed - Need to abandon the typing
    var val = Value;
    bool val_changed = !val.Equals(m_last_text_changed_value);
    m_last_text_changed_value = val;

    if (val_changed)
    {
      return;
    }

    // The same Value as at the previous text change means the text changed without changing the
    // number, so pending typed text is committed on the parent.
    ViewModel?.Parent?.CommitPendingKeyedInText();
  }

  void OnKeyDownHandler(object sender, KeyEventArgs e)
  {
    switch (e.Key)
    {
      // Escape drops the typed-input state, and navigation keys, Tab and Enter leave it alone. Any
      // other key marks the view model as holding typed input.
      case Keys.Escape:
        ViewModel?.ClearKeyedInText();
        break;
      case Keys.Up:
      case Keys.Down:
      case Keys.Left:
      case Keys.Right:
      case Keys.Tab:
      case Keys.Enter:
        break;
      default:
        ViewModel?.KeyDown();
        break;
    }
  }

  BoxEditNumericUpDownViewModel ViewModel => DataContext as BoxEditNumericUpDownViewModel;

  void Attach(BoxEditNumericUpDownViewModel vm)
  {
    DataContext = vm;
    this.Bind(c => c.Enabled, vm, m => m.Enabled, DualBindingMode.OneWay);
    this.Bind(c => c.Prefix, vm, m => m.PrefixText, DualBindingMode.OneWay);
    this.Bind(c => c.IsAlternateTextVisible, vm, m => m.ShowAlternateText, DualBindingMode.OneWay);
    this.Bind(c => c.AlternateText, vm, m => m.AlternateText, DualBindingMode.OneWay);
    this.Bind(c => c.RelativeValue, vm, m => m.RelativeValue, DualBindingMode.OneWay);
    this.Bind(c => c.ControlValue, vm, m => m.ControlValue, DualBindingMode.OneWay);
    this.Bind(c => c.Text, vm, m => m.Text, DualBindingMode.OneWay);

    ValueBinding.BindDataContext((BoxEditNumericUpDownViewModel m) => m.Value, DualBindingMode.OneWay);
  }

  protected override void OnLoad(EventArgs e)
  {
    base.OnLoad(e);
    // The handler is attached only while the control is loaded and is removed in OnUnLoad. Decimal
    // places are re-read because the parent setting may have changed in between.
    ViewModel.Parent.PropertyChanged += OnParentPropertyChanged;
    UpdateMaximumDecimalPlaces();
  }

  protected override void OnUnLoad(EventArgs e)
  {
    base.OnUnLoad(e);
    ViewModel.Parent.PropertyChanged -= OnParentPropertyChanged;
  }

  protected override void OnLostFocus(EventArgs e)
  {
    base.OnLostFocus(e);
    ViewModel?.Parent?.CommitPendingKeyedInText();
  }

  void OnParentPropertyChanged(object sender, PropertyChangedEventArgs e)
  {
    if (nameof(ViewModel.Parent.LengthUnits).Equals(e.PropertyName, StringComparison.Ordinal))
      SetFormatLengthUnits(ViewModel.Parent.LengthUnits, ViewModel.Parent.DistanceDisplayMode);

    if (nameof(ViewModel.Parent.MaximumDecimalPlaces).Equals(e.PropertyName, StringComparison.Ordinal))
      UpdateMaximumDecimalPlaces();
  }

  void UpdateMaximumDecimalPlaces()
  {
    var maximumDecimalPlacesSetting = ViewModel?.Parent?.MaximumDecimalPlaces ?? default;
    var maximumDecimalPlacesRequired = DecimalPlacesRequired(Increment);
    // The parent's setting is raised to whatever the Increment needs. A step of 0.25 with a
    // setting of 0 gives max(0, 2) = 2.
    MaximumDecimalPlaces = Math.Max(maximumDecimalPlacesSetting, maximumDecimalPlacesRequired);
  }

  /// <summary>
  /// Counts the decimals needed to show value, up to 7, by multiplying by 10 until it lies within a
  /// small tolerance of a whole number. For 0.25 the steps are 0.25, 2.5 and 25, so 2 is returned.
  /// NaN, infinity and zero give 0.
  /// </summary>
  static int DecimalPlacesRequired(double value)
  {
    value = Math.Abs(value);
    if (double.IsNaN(value) || double.IsInfinity(value) || value <= 0.0)
      return 0;

    var remainder = value;
    const int outputprecision = 7;
    for (var i = 0; i < outputprecision; i++)
    {
      var a = Math.Floor(remainder + 0.5);
      var epsilon = 1.0e-9 * (a > 1.0 ? a : 1.0);
      if (Math.Abs(remainder - a) <= epsilon)
        return i;
      remainder *= 10.0;
    }
    return outputprecision;
  }

  public double ControlValue
  {
    get => ViewModel.ControlValue;
    set
    {
      var controlValue = ViewModel.ControlValue;
      // The view model's value is copied to a local. SetProperty updates the local and reports
      // whether it differed, and only then is the result written back.
      if (!SetProperty(value, ref controlValue))
        return;

      ViewModel.ControlValue = controlValue;
    }
  }

  public double RelativeValue
  {
    get => ViewModel.RelativeValue;
    set
    {
      var relativeValue = ViewModel.RelativeValue;
      if (!SetProperty(value, ref relativeValue))
        return;

      ViewModel.RelativeValue = relativeValue;
    }
  }
}
