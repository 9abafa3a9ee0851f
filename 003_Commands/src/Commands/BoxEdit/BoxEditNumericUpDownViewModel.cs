/*
 * Holds the state of one box-edit numeric field and decides whether a number is kept as an
 * absolute value or as a Δ-prefixed offset. Set is the entry point for new numbers. KeyDown and
 * ClearKeyedInText toggle an override that forces absolute handling while the user types. Property
 * changes whose name contains "value" are forwarded to the parent's Apply.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.UI;

namespace Commands.Commands.BoxEdit;

class BoxEditNumericUpDownViewModel : Rhino.UI.ViewModel
{
  string m_text;
  string m_prefix_text;
  string m_alternate_text = VariesString;
  bool m_enabled = true;
  bool m_use_relative_value;
  bool m_show_alternate_text;

  public BoxEditNumericUpDownViewModel(BoxEditViewModel parent)
  {
    Parent = parent;
    PropertyChanged += (sender, e) =>
    {
      // The match is case-insensitive and by substring, so UseRelativeValue also forwards. Value,
      // ControlValue and RelativeValue raise nothing themselves and reach the parent only through
      // RaisePropertyChanged("Value") in Set.
      if (e.PropertyName.IndexOf("value", StringComparison.OrdinalIgnoreCase) >= 0)
        Parent?.Apply(sender, e);
    };
  }

  public BoxEditViewModel Parent { get; }

  public void SetVaries(double value)
  {
    Set(value);
    AlternateText = VariesString;
    ShowAlternateText = true;
    PrefixText = "";
  }

  bool SetRelativeValue(double value)
  {
    bool rc = false;
    PrefixText = "";
    if (float.MinValue <= value && value <= float.MaxValue)
    {
      RelativeValue = value;
      ControlValue = RhinoMath.UnsetValue;
      ShowAlternateText = false;
      PrefixText = "Δ";
      rc = true;
    }
    return rc;
  }

  public bool Set(double value)
  {
    ShowAlternateText = false;

    // An equal value returns early with no notification. The override skips both checks, so typed
    // input is always applied as an absolute number.
    if (UseRelativeValue && !OverrideUseRelative)
    {
      if (RelativeValue == value)
        return true;
    }
    else if (!OverrideUseRelative && ControlValue == value)
    {
      if (value == RhinoMath.UnsetValue)
      {
        // user edited the value away from an undefined state.
        Value = 0.0;
        RaisePropertyChanged("Value");
      }

      return true;
    }

    bool rc = false;

    if (float.MinValue <= value && value <= float.MaxValue)
    {
      Value = value;
      ControlValue = value;
      RelativeValue = 0.0;
      PrefixText = "";
      ShowAlternateText = false;

      // In relative mode, Set(5) first stores 5 as absolute. SetRelativeValue then turns it into
      // RelativeValue 5 with ControlValue unset and prefix Δ.
      if (UseRelativeValue && !OverrideUseRelative)
        if (!SetRelativeValue(value))
          rc = false;
        else
          rc = true;
      else
        rc = true;
    }
    else if (value == RhinoMath.UnsetValue)
    {
      // Reached only for the unset marker, which lies outside float range. It yields a Δ offset of
      // 0 whether or not UseRelativeValue is set.
      Value = 0.0;
      ControlValue = RhinoMath.UnsetValue;

      rc = SetRelativeValue(0.0);
    }

    // Raised even when an out-of-range value was rejected; in that case nothing else changed and
    // false is returned.
    RaisePropertyChanged("Value");
    return rc;
  }

  public void KeyDown()
  {
    OverrideUseRelative = true;
  }

  public void ClearKeyedInText()
  {
    OverrideUseRelative = false;
  }

  #region properties

  public bool OverrideUseRelative { get; set; }

  public double Value { get; set; }

  public double ControlValue { get; set; }

  public double RelativeValue { get; set; }

  public bool UseRelativeValue
  {
    get => m_use_relative_value;
    set => SetProperty(value, ref m_use_relative_value);
  }

  public bool ShowAlternateText
  {
    get => m_show_alternate_text;
    set => SetProperty(value, ref m_show_alternate_text);
  }

  public string Text
  {
    get => m_text;
    set => SetProperty(value, ref m_text);
  }

  public string AlternateText
  {
    get => m_alternate_text;
    set => SetProperty(value, ref m_alternate_text);
  }

  static string VariesString => Localization.LocalizeString("Varies", typeof(BoxEditNumericUpDownViewModel).Assembly, 977);

  public string PrefixText
  {
    get => m_prefix_text;
    set => SetProperty(value, ref m_prefix_text);
  }

  public bool Enabled
  {
    get => m_enabled;
    set => SetProperty(value, ref m_enabled);
  }

  #endregion
}
