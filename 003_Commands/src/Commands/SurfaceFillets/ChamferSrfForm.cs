/*
 * Builds the options panel for a chamfer-surface command: two distance sliders bound to the view
 * model's Radius0 and Radius1, a six-step range selector and an Equal/Linked/Free relation
 * selector. AddComponents lays out the controls, binds the sliders, attaches event handlers and
 * restores the saved range level from the "SurfaceFilletRange" application setting. It then calls
 * HandleRange, which resizes both slider ranges around their current values. Later, a range-button
 * click saves the new level and resizes again, and a slider drag that ends on or past a range
 * limit resizes too. Relation changes write the view model's linkStatus.
 */
using Eto.Drawing;
using Eto.Forms;
using System;
using System.ComponentModel;
using System.Linq.Expressions;
using Rhino;
using Rhino.PlugIns;
using Rhino.UI;
using Rhino.UI.Controls;
using Slider = Rhino.UI.Controls.Slider;

namespace Commands.Commands.SurfaceFillets
{
  internal class ChamferSrfForm : SurfaceFilletForm
  {
    private Slider _sldRadius0;
    private Slider _sldRadius1;
    private ButtonSegmentedItem _one_btn0;
    private ButtonSegmentedItem _two_btn0;
    private ButtonSegmentedItem _three_btn0;
    private ButtonSegmentedItem _four_btn0;
    private ButtonSegmentedItem _five_btn0;
    private ButtonSegmentedItem _six_btn0;
    private SegmentedButton _buttons0;
    private ButtonSegmentedItem _radiusLink_btn0;
    private ButtonSegmentedItem _radiusLink_btn1;
    private ButtonSegmentedItem _radiusLink_btn2;
    private SegmentedButton _radiusLinks;
    private Label _errorLabel;
    private Label _radius0Label;
    private Label _radius1Label;
    /// <summary>
    /// Set once RegisterControls has attached its handlers, so repeated calls do not subscribe the
    /// same handlers twice.
    /// </summary>
    private bool controls_registered;
    
    public virtual void EnableError(bool enable)
    {
      if (_errorLabel != null)
        _errorLabel.Visible = enable;
    }

    /// <summary>
    /// The error label is shown exactly while the view model reports that the chamfer is not
    /// initialized.
    /// </summary>
    public override void EnableControls()
    {
      if (!ViewModel.ChamferIsInitialized)
        EnableError(true);
      else
        EnableError(false);
    }

    public ChamferSrfForm(ChamferSrfViewModel viewModel)
      : base(viewModel)
    {
      this.Title = this.Title = Localization.LocalizeString("Chamfer Surface", 3371);
    }

    public new ChamferSrfViewModel ViewModel => _viewModel as ChamferSrfViewModel;

    protected override void AddComponents(bool minimalUI)
    {
      // Both sliders start with the larger of the two CalcDecimals results, so they share one
      // precision.
      int decimals = Math.Max(CalcDecimals(ViewModel.Radius0), CalcDecimals(ViewModel.Radius1));
      string label = Localization.LocalizeString("Failed at the current radii.", 2977);

      _errorLabel = new Label
      {
        Text = "(" + label + ")",
        Wrap = WrapMode.Word,
        TextAlignment = TextAlignment.Left,
        Visible = false,
      };

      _radius0Label = new Label() { Text = Localization.LocalizeString("Dist", 2051) + " 1", TextAlignment = TextAlignment.Left };
      _radius1Label = new Label() { Text = Localization.LocalizeString("Dist", 2052) + " 2", TextAlignment = TextAlignment.Left };

      StackLayout error = new StackLayout {
        Orientation = Orientation.Horizontal,
        Items ={null,_errorLabel}
      };

      var radius0 =
        new TableLayout
        {
          Padding = new Eto.Drawing.Padding(0, 0, 0, 2),
          Rows = {
            new TableRow
          (
            new TableCell(_radius0Label),
            new TableCell(error)
          ),
          null
          }
        };
      var radius1 =
        new TableLayout
        {
          Padding = new Eto.Drawing.Padding(0, 0, 0, 2),
          Rows = {
            new TableRow
          (
            new TableCell(_radius1Label)
          ),
          null
          }
        };
        
      // The six range buttons correspond to levels 0 to 5, and HandleClick maps each level to a
      // half-width. For example, "10" is level 3, which gives a half-width of 5.
      int w = 44;
      _one_btn0 = new ButtonSegmentedItem() { Text = "0.01", Width = w };
      _two_btn0 = new ButtonSegmentedItem() { Text = "0.1", Width = w };
      _three_btn0 = new ButtonSegmentedItem() { Text = "1", Width = w };
      _four_btn0 = new ButtonSegmentedItem() { Text = "10", Width = w };
      _five_btn0 = new ButtonSegmentedItem() { Text = "100", Width = w };
      // The last button is 4 units wider everywhere except on macOS.
      _six_btn0 = new ButtonSegmentedItem() { Text = "1000", Width = Rhino.Runtime.HostUtils.RunningOnOSX ? w : w + 4 };

      _buttons0 = new SegmentedButton() { SelectionMode = SegmentedSelectionMode.Single };
      _buttons0.Items.Add(_one_btn0);
      _buttons0.Items.Add(_two_btn0);
      _buttons0.Items.Add(_three_btn0);
      _buttons0.Items.Add(_four_btn0);
      _buttons0.Items.Add(_five_btn0);
      _buttons0.Items.Add(_six_btn0);

      _radiusLink_btn0 = new ButtonSegmentedItem() { Text = Localization.LocalizeString("Equal", 1759), ToolTip = Localization.LocalizeString("Use equal distances", 1857), Width = 89 };
      _radiusLink_btn1 = new ButtonSegmentedItem() { Text = Localization.LocalizeString("Linked", 1896), ToolTip = Localization.LocalizeString("Keep aspect ratio between Distance 1 and 2", 1898), Width = 89 };
      _radiusLink_btn2 = new ButtonSegmentedItem() { Text = Localization.LocalizeString("Free", 1899), ToolTip = Localization.LocalizeString("Use separate settings for Distance 1 and 2", 1900), Width = 89 };
      _radiusLinks = new SegmentedButton() { SelectionMode = SegmentedSelectionMode.Single, Width = 270 };
      _radiusLinks.Items.Add(_radiusLink_btn0);
      _radiusLinks.Items.Add(_radiusLink_btn1);
      _radiusLinks.Items.Add(_radiusLink_btn2);
      // Free is preselected before RegisterControls runs, so OnRadiusLinkClick is not called for
      // this initial selection.
      _radiusLinks.SelectedIndex = 2;


      _sldRadius0 = new Slider(this);
      _sldRadius0.DrawNumberUnderPoint = true;
      _sldRadius0.DrawBarColor = false;
      _sldRadius0.NewUIStyle = true;
      _sldRadius0.Decimals = decimals;
      _sldRadius0.MultipleValues = false;
      // Manually entered values may fall outside the range; OnRadiusChanged then calls HandleRange
      // to recentre the range around them.
      _sldRadius0.AllowValuesToCrossMaxRangeWhenManuallyEntered = true;
      _sldRadius0.AllowValuesToCrossMinRangeWhenManuallyEntered = true;
      _sldRadius0.Increment = 1;
      _sldRadius0.DisplayRange = true;
      _sldRadius0.ShowSettings = true;
      _sldRadius0.UpdateRange = true;
      _sldRadius0.Width = 270;

      _sldRadius1 = new Slider(this);
      _sldRadius1.DrawNumberUnderPoint = true;
      _sldRadius1.DrawBarColor = false;
      _sldRadius1.NewUIStyle = true;
      _sldRadius1.Decimals = decimals;
      _sldRadius1.MultipleValues = false;
      _sldRadius1.AllowValuesToCrossMaxRangeWhenManuallyEntered = true;
      _sldRadius1.AllowValuesToCrossMinRangeWhenManuallyEntered = true;
      _sldRadius1.Increment = 1;
      _sldRadius1.DisplayRange = true;
      _sldRadius1.ShowSettings = true;
      _sldRadius1.UpdateRange = true;
      _sldRadius1.Width = 270;

      var sStart = new Label();
      sStart.TextAlignment = TextAlignment.Left;
      sStart.Text = Localization.LocalizeString("Range", 1901);
      StackLayout content = new StackLayout
      {
        Spacing = 5,
        Orientation = Orientation.Vertical,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Items ={
          new StackLayout{ Spacing = 5, Orientation = Orientation.Horizontal, VerticalContentAlignment = VerticalAlignment.Center, Items = { radius0, null, _sldRadius0 }},
          new StackLayout{ Spacing = 5, Orientation = Orientation.Horizontal, VerticalContentAlignment = VerticalAlignment.Center, Items = { radius1, null, _sldRadius1 }},
          null,
        new StackLayout{ Spacing = 5, Orientation = Orientation.Horizontal, Padding = new Eto.Drawing.Padding(0,0,0,20), VerticalContentAlignment = VerticalAlignment.Center, Items = { sStart, null, _buttons0 }},
          new StackLayout{ Spacing = 5, Padding = new Eto.Drawing.Padding(0,0,0,20), Orientation = Orientation.Horizontal, VerticalContentAlignment = VerticalAlignment.Center, Items = { new Label{ Text = Localization.LocalizeString("Relation", 1996)}, null, _radiusLinks }}
          }
      };

      // The initial range is 0 to twice the current radius, which puts the value at mid-track; a
      // zero radius gives a 0 to 0 range. HandleRange at the end of this method replaces the range
      // whenever a range button is selected.
      _sldRadius0.SetMinMax(0.0, ViewModel.Radius0 * 2.0);
      // Binds the slider's Value1 to the view model's Radius0 in both directions through the data
      // context.
      _sldRadius0.BindDataContext(c => c.Value1, (ChamferSrfViewModel m) => m.Radius0);
      _sldRadius0.Value1 = ViewModel.Radius0;

      _sldRadius1.SetMinMax(0.0, ViewModel.Radius1 * 2.0);
      _sldRadius1.BindDataContext(c => c.Value1, (ChamferSrfViewModel m) => m.Radius1);
      _sldRadius1.Value1 = ViewModel.Radius1;

      _stackLayout.AddRange(new[] {
  new Eto.Forms.StackLayoutItem(content)
        });

      base.AddComponents(true);
      RegisterControls();
      // Level 3 (the "10" button) is the default and is written to the settings when no value is
      // stored yet.
      int level = 3;

      PersistentSettings rhinoAppSettings = PersistentSettings.RhinoAppSettings;
      int val;
      if (!rhinoAppSettings.TryGetInteger("SurfaceFilletRange", out val))
      {
        rhinoAppSettings.SetInteger("SurfaceFilletRange", level);
      }
      else
      {
        level = val;
      }
      // A stored level outside 0 to 5 selects no button, so the HandleRange call below returns
      // without changing the ranges.
      switch (level)
      {
        case 0:
          _one_btn0.Selected = true;
          break;
        case 1:
          _two_btn0.Selected = true;
          break;
        case 2:
          _three_btn0.Selected = true;
          break;
        case 3:
          _four_btn0.Selected = true;
          break;
        case 4:
          _five_btn0.Selected = true;
          break;
        case 5:
          _six_btn0.Selected = true;
          break;
      }
      HandleRange();
    }

    private void RegisterControls()
    {
      if (!controls_registered)
      {
        _one_btn0.Click += OnClick;
        _two_btn0.Click += OnClick;
        _three_btn0.Click += OnClick;
        _four_btn0.Click += OnClick;
        _five_btn0.Click += OnClick;
        _six_btn0.Click += OnClick;
        _sldRadius0.PropertyChanged += OnRadiusChanged;
        _sldRadius1.PropertyChanged += OnRadiusChanged;
        _radiusLinks.SelectedIndexChanged += OnRadiusLinkClick;
        controls_registered = true;
      }
    }

    /// <summary>
    /// Reads the level from whichever range button is selected and hands it to HandleClick. If no
    /// button is selected, it returns and the ranges are left as they are.
    /// </summary>
    private void HandleRange()
    {
      int level = -1;
      if (_one_btn0.Selected)
        level = 0;
      else if (_two_btn0.Selected)
        level = 1;
      else if (_three_btn0.Selected)
        level = 2;
      else if (_four_btn0.Selected)
        level = 3;
      else if (_five_btn0.Selected)
        level = 4;
      else if (_six_btn0.Selected)
        level = 5;
      else return;
      HandleClick(level);
    }

    /// <summary>
    /// Every sender that passes the check below maps to a level from 0 to 5. That level is saved as
    /// the "SurfaceFilletRange" setting, so the next time the panel opens it restores the same
    /// range.
    /// </summary>
    private void OnClick(object sender, EventArgs args)
    {
      int level = -1;
      if (sender == _one_btn0 || sender == _two_btn0 || sender == _three_btn0 || sender == _four_btn0 || sender == _five_btn0 || sender == _six_btn0)
      {
        if (sender == _one_btn0)
          level = 0;
        if (sender == _two_btn0)
          level = 1;
        if (sender == _three_btn0)
          level = 2;
        if (sender == _four_btn0)
          level = 3;
        if (sender == _five_btn0)
          level = 4;
        if (sender == _six_btn0)
          level = 5;

        if (level >= 0)
          PersistentSettings.RhinoAppSettings.SetInteger("SurfaceFilletRange", level);
        HandleClick(level);
      }
    }

    private void OnRadiusLinkClick(object sender, EventArgs e)
    {
      // Equal disables the second slider and its label and copies the first distance into it.
      // Linked and Free only record the status and re-enable the second slider.
      if (_radiusLinks.SelectedIndex == 0)
      {
        ViewModel.linkStatus = ChamferSrfViewModel.LinkStatus.Equal;
        _sldRadius1.Enabled = false;
        _sldRadius1.Value1 = _sldRadius0.Value1;
        _radius1Label.Enabled = false;        
      }
      if (_radiusLinks.SelectedIndex == 1)
      {
        ViewModel.linkStatus = ChamferSrfViewModel.LinkStatus.Linked;
        _sldRadius1.Enabled = true;
        _radius1Label.Enabled = true;
      }
      if (_radiusLinks.SelectedIndex == 2)
      {
        ViewModel.linkStatus = ChamferSrfViewModel.LinkStatus.Free;
        _sldRadius1.Enabled = true;
        _radius1Label.Enabled = true;
      }
    }

    private void UnregisterControls()
    {
      if (!controls_registered)
      {
        _one_btn0.Click -= OnClick;
        _two_btn0.Click -= OnClick;
        _three_btn0.Click -= OnClick;
        _four_btn0.Click -= OnClick;
        _five_btn0.Click -= OnClick;
        _six_btn0.Click -= OnClick;
        _radiusLinks.SelectedIndexChanged -= OnRadiusLinkClick;
        controls_registered = false;
      }
    }

    /// <summary>
    /// Handles property changes from either distance slider and ignores any other sender.
    /// </summary>
    private void OnRadiusChanged(object sender, PropertyChangedEventArgs args)
    {
      Slider sender2 = null;
      if (sender == _sldRadius0)
        sender2 = _sldRadius0;
      else if (sender == _sldRadius1)
        sender2 = _sldRadius1;
      else
        return;

      // Reacts only when the change is reported as "OnEndChanged", which the view model then
      // passes on through RaiseRecycleCommandLine.
      if (args.PropertyName.Equals("OnEndChanged"))
      {
        ViewModel?.RaiseRecycleCommandLine();
        double value = (double)sender2.Value1;
        // A value at or beyond either end of the range triggers HandleRange, which centres a new
        // range on the current values using the selected level.
        if (value <= sender2.Min || value >= sender2.Max)
          HandleRange();
      }
    }

    /// <summary>
    /// Maps a level to a half-width (dist) and an increment/minimum decimal count (inc). Any level
    /// outside 0 to 5 returns without touching the sliders.
    /// </summary>
    private void HandleClick(int level)
    {
      double dist = 0.0;
      int inc = 0;

      switch (level)
      {
        case 0:
          dist = 0.5 * 0.01;
          inc = 3;
          break;
        case 1:
          dist = 0.5 * 0.1;
          inc = 3;
          break;
        case 2:
          dist = 0.5;
          inc = 2;
          break;
        case 3:
          dist = 5.0;
          inc = 2;
          break;
        case 4:
          dist = 50.0;
          inc = 1;
          break;
        case 5:
          dist = 500.0;
          inc = 1;
          break;
        default:
          return;
      }
      UnregisterControls();

      // Gives both sliders one shared range that extends dist below the smaller value and dist
      // above the larger one. For example, at level 2 with values 10 and 12, the range is 9.5 to
      // 12.5.
      void SetMinMax(Slider s0, Slider s1)
      {
        double min = Math.Min((double)s0.Value1 - dist, (double)s1.Value1 - dist);
        double max = Math.Max((double)s0.Value1 + dist, (double)s1.Value1 + dist);
        // A range that would go below zero is clamped at 0, and its width is kept at no less than
        // 2 × dist. For example, at level 3 with values 3 and 8, the raw range is -2 to 13; it
        // becomes 0 to 13, because 13 already exceeds 2 × 5.
        if (min < 0.0)
        {
          min = 0.0;
          max = Math.Max(max, 2.0 * dist);
        }
        // Each slider keeps its own current value while its limits change. Its decimals become the
        // larger of its CalcDecimals result and inc, so at least inc digits are shown.
        s0.ResetMinMax(min, max, (double)s0.Value1);
        s0.Decimals = Math.Max(CalcDecimals((double)s0.Value1), inc);
        s0.Increment = inc;
        s1.ResetMinMax(min, max, (double)s1.Value1);
        s1.Decimals = Math.Max(CalcDecimals((double)s1.Value1), inc);
        s1.Increment = inc;
      }

      SetMinMax(_sldRadius0, _sldRadius1);

      RegisterControls();
    }
  }
}
