/*
 * Builds the radius section of the fillet surface form. A slider is bound two-way to
 * FilletSrfViewModel.Radius, and a six-button range bar sets the slider's span to 0.01, 0.1, 1,
 * 10, 100 or 1000 units around the current radius. The selected range index is kept in the Rhino
 * app setting SurfaceFilletRange, read when the controls are built and written when a range button
 * is clicked. Range changes go through HandleClick, which detaches the click and slider handlers
 * while it resets the slider bounds. When the slider reports OnEndChanged at or past its bounds,
 * OnRadiusChanged reapplies the selected range so the window follows the value. EnableControls
 * shows an error and disables the blend controls while the fillet is not initialized.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using Eto.Forms;
using Rhino.UI.Controls;
using Eto.Drawing;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.FileIO;
using Rhino;
using Slider = Rhino.UI.Controls.Slider;

namespace Commands.Commands.SurfaceFillets
{
  class FilletSrfForm : SurfaceFilletForm
  {
    Slider _sldRadius;
    ButtonSegmentedItem m_one_btn;
    ButtonSegmentedItem m_two_btn;
    ButtonSegmentedItem m_three_btn;
    ButtonSegmentedItem m_four_btn;
    ButtonSegmentedItem m_five_btn;
    ButtonSegmentedItem m_six_btn;
    SegmentedButton m_buttons;
    /// <summary>
    /// _min and _max hold the bounds last set by HandleClick; OnRadiusChanged compares them with
    /// the slider's actual bounds.
    /// </summary>
    double _min;
    double _max;
    /// <summary>
    /// Index into _rangeButtons; the default 3 selects the span of 10.
    /// </summary>
    int _selectedRangeIndex = 3;
    Label _errorLabel;
    (ButtonSegmentedItem Item1, double Item2, int Item3)[] _rangeButtons;

    /// <summary>
    /// Selects the button for an index from 0 to 5 and applies its span and decimals, matching the
    /// entries of _rangeButtons; any other index only updates the field.
    /// </summary>
    public void SetSelectedRangeIndex(int index)
    {
      _selectedRangeIndex = index;
      switch (index)
      {
        case 0:
          m_one_btn.Selected = true;
          HandleClick(.01, 3);
          break;
        case 1:
          m_two_btn.Selected = true;
          HandleClick(.1, 3);
          break;
        case 2:
          m_three_btn.Selected = true;
          HandleClick(1.0, 2);
          break;
        case 3:
          m_four_btn.Selected = true;
          HandleClick(10.0, 1);
          break;
        case 4:
          m_five_btn.Selected = true;
          HandleClick(100.0, 1);
          break;
        case 5:
          m_six_btn.Selected = true;
          HandleClick(1000.0, 0);
          break;
      }
    }
    public virtual void EnableError(bool enable)
    {
      if (_errorLabel != null)
      {
        _errorLabel.Visible = enable;
      }
    }
    /// <summary>
    /// While the fillet is not initialized, the error label is shown and the blend controls are
    /// disabled; base.EnableControls is called only in the initialized case.
    /// </summary>
    public override void EnableControls()
    {
      if (!ViewModel.FilletIsInitialized)
      {
        EnableError(true);
        _segmentedBlendType.Enabled = false;
        _sldTanSlider.Enabled = false;
        _sldInnerSlider.Enabled = false;
        _blendDegreeDropdown.Enabled = false;
      }
      else
      {
        _segmentedBlendType.Enabled = true;
        _sldTanSlider.Enabled = true;
        _sldInnerSlider.Enabled = true;
        _blendDegreeDropdown.Enabled = true;
        EnableError(false);
        base.EnableControls();
      }
    }

    public FilletSrfForm(FilletSrfViewModel viewModel)
      : base(viewModel)
    {

      this.Title = Rhino.UI.Localization.LocalizeString("Fillet Surface", 3389);
    }
    public FilletSrfViewModel ViewModel => _viewModel as FilletSrfViewModel;
    bool controls_registered = false;

    protected override void AddComponents(bool minimalUI)
    {
      // The slider's decimals start from the radius's own precision.
      int decimals = CalcDecimals(ViewModel.Radius);

      string errorMessage = Rhino.UI.Localization.LocalizeString("Failed at the current radius.", 2518);
      // Hidden until EnableError(true) is called.
      _errorLabel = new Label { Text = $"({errorMessage})", Wrap = WrapMode.Word, TextAlignment = TextAlignment.Left, Visible = false };

      var label = new Label { Text = Rhino.UI.Localization.LocalizeString("Radius", 2053) };
      var label_and_error = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Items = { null, _errorLabel }
      };
      var first_text = new StackLayout
      {
        Orientation = Orientation.Vertical,
        Spacing = 5
      };
      first_text.Items.Add(new StackLayoutItem(label, expand: true));
      first_text.Items.Add(new StackLayoutItem(label_and_error, expand: true));

      int button_width = 44;
      m_one_btn = new ButtonSegmentedItem { Text = "0.01", Width = button_width };
      m_two_btn = new ButtonSegmentedItem { Text = "0.1", Width = button_width };
      m_three_btn = new ButtonSegmentedItem { Text = "1", Width = button_width };
      m_four_btn = new ButtonSegmentedItem { Text = "10", Width = button_width };
      m_five_btn = new ButtonSegmentedItem { Text = "100", Width = button_width };
      // On platforms other than macOS, the last button is 4 units wider.
      m_six_btn = new ButtonSegmentedItem { Text = "1000", Width = Rhino.Runtime.HostUtils.RunningOnOSX ? button_width : button_width + 4 };
      // Each entry pairs a button with its span and the increment that HandleClick also uses as a
      // minimum decimal count; OnRangeButtonClick finds the entry by sender.
      _rangeButtons = new[]
      {
        (m_one_btn, .01, 3),
        (m_two_btn, .1, 3),
        (m_three_btn, 1d, 2),
        (m_four_btn, 10d, 1),
        (m_five_btn, 100d, 1),
        (m_six_btn, 1000d, 0)
      };

      m_buttons = new SegmentedButton()
      {
        SelectionMode = SegmentedSelectionMode.Single,
        Items = { m_one_btn, m_two_btn, m_three_btn, m_four_btn, m_five_btn, m_six_btn}
      };

      // Typed values may fall outside the slider's min and max; OnRadiusChanged then recenters the
      // range.
      _sldRadius = new Slider(this, false)
      {
        DrawNumberUnderPoint = true,
        DrawBarColor = false,
        NewUIStyle = true,
        Decimals = decimals,
        MultipleValues = false,
        AllowValuesToCrossMaxRangeWhenManuallyEntered = true,
        AllowValuesToCrossMinRangeWhenManuallyEntered = true,
        Increment = 1,
        DisplayRange = true,
        ShowSettings = true,
        UpdateRange = true
      };

      var first_layout_slider = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        VerticalContentAlignment = VerticalAlignment.Bottom,
        Spacing = 5,
        Items ={
          new TableLayout { Rows = { new TableRow(label) }, Padding = new Padding(0, 0, 0, 2)},
          null,
          new TableLayout {  Rows = { new TableRow(new TableCell(_sldRadius, true)) }, Width = 270 }
        }
      };

      var label_range = new Label { Text = Rhino.UI.Localization.LocalizeString("Range", 2055) };
      var second_layout_slider = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        VerticalContentAlignment = VerticalAlignment.Center,
        Spacing = 5,
        Items ={
          label_range,
          null,
          new TableLayout {  Rows = { new TableRow(new TableCell(m_buttons, true)) }, Width = 270 }
        }
      };

      var layout = new StackLayout
      {
        Orientation = Orientation.Vertical,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Spacing = 10,
        Padding = new Padding(0, 0, 0, 17),
        Items = { first_layout_slider, second_layout_slider }
      };

      // The initial bounds of 0 to twice the radius are replaced once a range is applied below.
      _sldRadius.SetMinMax(0, ViewModel.Radius * 2);


      // The two-way binding makes slider moves set ViewModel.Radius, whose setter raises the
      // update.
      _sldRadius.BindDataContext(c => c.Value1, (FilletSrfViewModel m) => m.Radius, DualBindingMode.TwoWay);
      _sldRadius.Value1 = ViewModel.Radius;

      // The radius layout is added to _stackLayout before the base components are built.
      _stackLayout.AddRange(new StackLayoutItem[] { layout });
      base.AddComponents(minimalUI:false);

      // Handlers are attached before the range is applied; HandleClick detaches and reattaches
      // them itself.
      RegisterControls();
      _selectedRangeIndex = 3;
      var settings = PersistentSettings.RhinoAppSettings;
      // On first use the default index 3 is written; otherwise the stored index is used as it is.
      if (!settings.TryGetInteger("SurfaceFilletRange", out int index))
      {
        settings.SetInteger("SurfaceFilletRange", _selectedRangeIndex);
      }
      else
      {
        _selectedRangeIndex = index;
      }
      // Selects the button and applies its span, then HandleRange applies the selected button's
      // span again around the same value.
      SetSelectedRangeIndex(_selectedRangeIndex);
      HandleRange();
    }
    void OnRangeButtonClick(object sender, EventArgs e)
    {
      // Matches the clicked button against the table; the index found is both applied and
      // persisted.
      for (int i = 0; i < _rangeButtons.Length; i++)
      {
        if (sender == _rangeButtons[i].Item1)
        {
          HandleClick(_rangeButtons[i].Item2, _rangeButtons[i].Item3);
          _selectedRangeIndex = i;
          PersistentSettings.RhinoAppSettings.SetInteger("SurfaceFilletRange", _selectedRangeIndex);
          break;
        }
      }
    }
    void RegisterControls()
    {
      // The flag makes registration idempotent, so no handler is attached twice.
      if (!controls_registered)
      {
        foreach (var item in _rangeButtons)
          item.Item1.Click += OnRangeButtonClick;
        _sldRadius.PropertyChanged += OnRadiusChanged;
        controls_registered = true;
      }
    }

    void UnRegisterControls()
    {
      if (controls_registered)
      {
        foreach (var item in _rangeButtons)
          item.Item1.Click -= OnRangeButtonClick;
        _sldRadius.PropertyChanged -= OnRadiusChanged;
        controls_registered = false;
      }
    }

    /// <summary>
    /// Reapplies the span of each selected button; with none selected, nothing changes.
    /// </summary>
    void HandleRange()
    {
      if (m_one_btn.Selected)
      {
        HandleClick(.01, 3);
      }
      if (m_two_btn.Selected)
      {
        HandleClick(.1, 3);
      }
      if (m_three_btn.Selected)
      {
        HandleClick(1.0, 2);
      }
      if (m_four_btn.Selected)
      {
        HandleClick(10.0, 1);
      }
      if (m_five_btn.Selected)
      {
        HandleClick(100.0, 1);
      }
      if (m_six_btn.Selected)
      {
        HandleClick(1000.0, 0);
      }
    }

    /// <summary>
    /// Same effect as clicking the first entry through OnRangeButtonClick: span 0.01, 3 decimals,
    /// and index 0 stored.
    /// </summary>
    void OnOneClick(object sender, EventArgs e)
    {
      HandleClick(.01, 3);
      _selectedRangeIndex = 0;
      PersistentSettings.RhinoAppSettings.SetInteger("SurfaceFilletRange", _selectedRangeIndex);

    }

    void OnTwoClick(object sender, EventArgs e)
    {
      HandleClick(.1, 3);
      _selectedRangeIndex = 1;
      PersistentSettings.RhinoAppSettings.SetInteger("SurfaceFilletRange", _selectedRangeIndex);

    }

    void OnThreeClick(object sender, EventArgs e)
    {
      HandleClick(1.0, 2);
      _selectedRangeIndex = 2;
      PersistentSettings.RhinoAppSettings.SetInteger("SurfaceFilletRange", _selectedRangeIndex);

    }

    void OnFourClick(object sender, EventArgs e)
    {
      HandleClick(10.0, 1);
      _selectedRangeIndex = 3;
      PersistentSettings.RhinoAppSettings.SetInteger("SurfaceFilletRange", _selectedRangeIndex);
    }

    void OnFiveClick(object sender, EventArgs e)
    {
      HandleClick(100.0, 1);
      _selectedRangeIndex = 4;
      PersistentSettings.RhinoAppSettings.SetInteger("SurfaceFilletRange", _selectedRangeIndex);
    }

    void OnSixClick(object sender, EventArgs e)
    {
      HandleClick(1000.0, 0);
      _selectedRangeIndex = 5;
      PersistentSettings.RhinoAppSettings.SetInteger("SurfaceFilletRange", _selectedRangeIndex);
    }

    /// <summary>
    /// Centres a window of width range on the current value, e.g. value 50 with range 10 gives 45
    /// to 55. Near zero the window is clamped to start at 0, so value 3 with range 10 gives 0 to 10
    /// rather than -2 to 8.
    /// </summary>
    void HandleClick(double range, int increment)
    {
      // Detaching first keeps the slider changes below from re-entering OnRadiusChanged or the
      // click handler.
      UnRegisterControls();
      _min = (double)_sldRadius.Value1 - range / 2.0;
      _max = (double)_sldRadius.Value1 + range / 2.0;
      // A negative radius is clamped to 0 before the new bounds are applied.
      if ((double)_sldRadius.Value1 < 0)
        _sldRadius.Value1 = 0;
      if (_min < 0)
      {
        _min = 0;
        _max = range;
      }
      _sldRadius.Increment = increment;
      _sldRadius.ResetMinMax(_min, _max, (double)_sldRadius.Value1);
      // Decimals become the larger of the radius's own precision and the increment argument, e.g.
      // at least 3 for the 0.01 span.
      _sldRadius.Decimals = Math.Max(CalcDecimals(ViewModel.Radius), increment);
      RegisterControls();
    }
    void OnRadiusChanged(object sender, PropertyChangedEventArgs e)
    {
      // Only the end-of-change notification acts, so intermediate updates neither recycle the
      // command line nor move the range.
      if (e.PropertyName.Equals("OnEndChanged"))
      {
        ViewModel?.RaiseRecycleCommandLine();
        var radius = (double)_sldRadius.Value1;
        // The range is recentred when the slider's bounds no longer match those HandleClick set,
        // or when the value sits on or past a bound, e.g. 55 in a 45 to 55 window gets the window
        // 50 to 60.
        if (_sldRadius.Min != _min || _sldRadius.Max != _max || (radius <= _sldRadius.Min || radius >= _sldRadius.Max))
        {
          HandleRange();
        }
      }
    }
  }
}
