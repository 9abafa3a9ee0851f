/*
 * Shows a floating, non-resizable Eto options window for a surface fillet command. Each control
 * starts from and is bound to the view model passed to the constructor. The OK, Cancel and
 * keyboard handlers never close the window themselves; they post Enter or Cancel events to Rhino
 * for the active document. The window only closes once DoClose has set _CommandEnding, because
 * OnClosing cancels every other close. EnableControls turns the blend-type-specific controls on or
 * off from the selected segment and degree, and runs after the layout is built and on each blend
 * type change.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.FileIO;
using Rhino.UI;
using Rhino.UI.Controls;
using Slider = Rhino.UI.Controls.Slider;

namespace Commands.Commands.SurfaceFillets
{
  public class SurfaceFilletForm : FloatingForm
  {
    /// <summary>
    /// Kept alongside DataContext because the controls read their starting values straight from it
    /// and OnBlendTypeChanged reads BlendType from it.
    /// </summary>
    protected SurfaceFilletViewModel _viewModel;

    /// <summary>
    /// When the user clicks OK or cancel, this bool gets set to true. Intercepting the close command allows focus to go back into Rhino.
    /// </summary>
    protected bool _CommandEnding;

    /// <summary>
    /// A close from the title bar or system menu is turned into a posted cancel, so Rhino handles
    /// the cancel while the window stays open; only a close started through DoClose, which sets
    /// _CommandEnding first, gets through.
    /// </summary>
    protected override void OnClosing(CancelEventArgs e)
    {
      if (!_CommandEnding)
      {
        e.Cancel = true; // this prevents the dialog from closing.
        RhinoApp.PostCancelEvent(RhinoDoc.ActiveDoc.RuntimeSerialNumber);
      }
      base.OnClosing(e);
    }

    //
    // Eto stuff
    // Eto is like Rhino's version of MFC, WPF, etc. It allows constructing consistent UI in a cross-platform manner.
    //

    protected SegmentedButton _segmentedBlendType;
    protected ButtonSegmentedItem _arcButton;
    protected ButtonSegmentedItem _deformableButton;
    protected ButtonSegmentedItem _blendButton;

    protected Slider _sldTanSlider;
    protected Slider _sldInnerSlider;

    protected Label _tanSliderLabel;
    protected Label _innerSliderLabel;
    protected Label _degreeLabel;

    protected DropDown _blendDegreeDropdown;
    
    protected CheckBox _trimCheck;
    protected CheckBox _extendCheck;
    protected CheckBox _continueCheck;
    protected CheckBox _joinCheck;

    /// <summary>
    /// Filled by AddComponents and read once by InitializeComponents to build Content, so
    /// AddComponents must run first; calling it again would append a second set of items.
    /// </summary>
    protected List<StackLayoutItem> _stackLayout = new List<StackLayoutItem>();

    public SurfaceFilletForm(SurfaceFilletViewModel viewModel)
    {
      _viewModel = viewModel;

      // DataContext is set before InitializeComponents so the BindDataContext calls made while
      // building the controls have a context to bind to.
      DataContext = viewModel;

      Resizable = false;
      AutoSize = true;
      Closeable = true;
      Maximizable = false;
      Minimizable = false;
      ShowInTaskbar = false;

      _CommandEnding = false;

      InitializeComponents();
      this.UseRhinoStyle();
    }

    /// <summary>
    /// Virtual switches for subclasses: turning either off removes that checkbox from the layout,
    /// and HelpUrl is null unless overridden.
    /// </summary>
    protected virtual bool AllowExtend { get { return true; } }
    protected virtual bool AllowContinue { get { return true; } }
    protected virtual string HelpUrl { get { return null; } }
    protected virtual void ShowHelp() 
    { 
      RhinoHelp.Show(HelpUrl);
    }

    /// <summary>
    /// Keys other than F1, Enter, Space and Escape are left unhandled here; each handled key marks
    /// the event handled so the control does not also act on it.
    /// </summary>
    protected override void OnKeyDown(KeyEventArgs e)
    {
      // in case the user clicks F1, open help
      if (e.Key == Keys.F1)
      {
        e.Handled = true;
        ShowHelp();
        return;
      }

      // allow enter or space to let Rhino know to post the enter key to complete the command
      if (e.Key == Keys.Enter || e.Key == Keys.Space)
      {
        e.Handled = true;
        RhinoApp.PostEnterEvent(RhinoDoc.ActiveDoc.RuntimeSerialNumber, false);
        return;
      }

      // allow cancel
      if (e.Key == Keys.Escape)
      {
        e.Handled = true;
        RhinoApp.PostCancelEvent(RhinoDoc.ActiveDoc.RuntimeSerialNumber);
        return;
      }
    }

    protected virtual void AddComponents(bool minimalUI)
    {
      var okButton = new Button { Text = Localization.LocalizeString("O&K", 179) };
      okButton.Click += OnOK;

      var cancelButton = new Button { Text = Localization.LocalizeString("C&ancel", 180) };
      cancelButton.Click += OnCancel;

      var helpButton = new Button()
      {
        Text = Localization.LocalizeString("Help", 4231)
      };
      // The mac-help style lets macOS draw its native round help button.
      if (Rhino.Runtime.HostUtils.RunningOnOSX) helpButton.Style = "mac-help";

      helpButton.Click += (sender, e) => ShowHelp();

      StackLayout buttonLayout;
      // The null entry is a flexible spacer: on macOS it pushes Cancel and OK to the right with
      // Help on the left, elsewhere all three buttons sit at the right.
      if (Rhino.Runtime.HostUtils.RunningOnOSX)
      {
        buttonLayout = new StackLayout
        {
          Orientation = Orientation.Horizontal,
          Spacing = 5,
          Items = { helpButton, null, cancelButton, okButton}
        };
      }
      else
      {        
        buttonLayout = new StackLayout
        {
          Orientation = Orientation.Horizontal,
          Spacing = 5,
          Items = { null, okButton, cancelButton, helpButton}
        };
      }

      _trimCheck = new CheckBox { Text = Localization.LocalizeString("&Trim", 2277), Checked = _viewModel.Trim };
      _trimCheck.BindDataContext(c => c.Checked, (FilletSrfViewModel m) => m.Trim);

      _extendCheck = new CheckBox { Text = Localization.LocalizeString("&Extend", 2278), Checked = _viewModel.Extend };
      _extendCheck.BindDataContext(c => c.Checked, (FilletSrfViewModel m) => m.Extend);

      _continueCheck = new CheckBox { Text = Localization.LocalizeString("&Continue across faces", 2985), Checked = _viewModel.ContinueAcrossFaces };
      _continueCheck.BindDataContext(c => c.Checked, (FilletSrfViewModel m) => m.ContinueAcrossFaces);
      // Index 2 is the G2 Blend segment; the same rule is reapplied in OnBlendTypeChanged when the
      // type changes.
      _continueCheck.Enabled = _viewModel.BlendType == 2 ? false : true;

      _joinCheck = new CheckBox { Text = Localization.LocalizeString("Join", 413), Checked = _viewModel.Join };
      _joinCheck.BindDataContext(c => c.Checked, (FilletSrfViewModel m) => m.Join);
      // Join's Enabled is bound to Trim, so Join can only be changed while Trim is checked.
      _joinCheck.BindDataContext(c => c.Enabled, (FilletSrfViewModel m) => m.Trim);

      // The array is sized exactly for the boxes shown: for example, with both AllowExtend and
      // AllowContinue false it has 2 slots, holding Trim and Join in that order.
      int numCheckBoxes = 4;
      if (!AllowExtend) numCheckBoxes--;
      if (!AllowContinue) numCheckBoxes--;
      StackLayoutItem[] checkStackItems = new StackLayoutItem[numCheckBoxes];
      int idx = 0;
      checkStackItems[idx++] = _trimCheck;
      checkStackItems[idx++] = _joinCheck;
      if (AllowExtend) checkStackItems[idx++] = _extendCheck;
      if (AllowContinue) checkStackItems[idx++] = _continueCheck;
      
      StackLayout checkboxLayout = new StackLayout(checkStackItems)
      {
        Orientation = Orientation.Vertical,
        Spacing = 8
      };

      int stackWidth = 270;

      // Minimal mode adds only the checkboxes and buttons and leaves the blend type, degree and
      // slider fields null; InitializeComponents itself always passes false.
      if (minimalUI)
      {
        _stackLayout.AddRange(new StackLayoutItem[]
        {
          checkboxLayout,
          buttonLayout
        });
        return;
      }

      var blendTypeLabel = new Label { Text = Localization.LocalizeString("Type", 2056) };
      
      _segmentedBlendType = new SegmentedButton() { Width = stackWidth };
      _segmentedBlendType.SelectionMode = SegmentedSelectionMode.Single;
      // Each segment is 270/3 - 1 = 89 wide, so the three together take 267 of the 270 units.
      _arcButton = new ButtonSegmentedItem() { Text = Localization.LocalizeString("Arc", 2057), Width = stackWidth/3 - 1};
      _deformableButton = new ButtonSegmentedItem() { Text = Localization.LocalizeString("Deformable", 2058), Width = stackWidth/3 - 1};
      _blendButton = new ButtonSegmentedItem() { Text = Localization.LocalizeString("G2 Blend", 2059), Width = stackWidth/3 - 1};
      _segmentedBlendType.Items.Add(_arcButton);
      _segmentedBlendType.Items.Add(_deformableButton);
      _segmentedBlendType.Items.Add(_blendButton);
      // The segment order sets the meaning of BlendType: Arc is 0, Deformable is 1 and G2 Blend is
      // 2, which EnableControls and OnBlendTypeChanged depend on.
      _segmentedBlendType.SelectedIndex = _viewModel.BlendType;
      _segmentedBlendType.BindDataContext(c => c.SelectedIndex, (FilletSrfViewModel m) => m.BlendType);
      _segmentedBlendType.SelectedIndexChanged += OnBlendTypeChanged;

      StackLayout slBlendType = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        VerticalContentAlignment = VerticalAlignment.Center,
        Spacing = 5,
        Padding = new Padding(0, 0, 0, 25),
        Items = 
        {
          blendTypeLabel,
          null,
          _segmentedBlendType,
        }
      };

      _tanSliderLabel = new Label { Text = Localization.LocalizeString("Tangent", 2060) };
      
      _sldTanSlider = new Slider(this, false)
      { 
        DrawNumberUnderPoint = true,
        DrawBarColor = true,
        NewUIStyle = true,
        Decimals = 3,
        MultipleValues = false,
        ShowSettings=false,
        Width = stackWidth
      };

      _innerSliderLabel = new Label { Text = Localization.LocalizeString("Bulge", 2061)};
      
      _sldInnerSlider = new Slider(this, false)
      {
        DrawNumberUnderPoint = true,      
        DrawBarColor = true,
        NewUIStyle = true,
        Decimals = 3,
        MultipleValues = false,
        ShowSettings = false,
        Width = stackWidth
      };
      
      // The -1 to 1 range is set before the initial value from the view model is assigned.
      _sldTanSlider.SetMinMax(-1.0, 1.0);
      _sldTanSlider.Value1 = _viewModel.TanSlider;
      _sldTanSlider.BindDataContext<double>("Value1", "TanSlider");
      _sldTanSlider.BindDataContext(c => c.Value1, (FilletSrfViewModel m) => m.TanSlider);

      _sldInnerSlider.SetMinMax(-1.0, 1.0);
      _sldInnerSlider.Value1 = _viewModel.InnerSlider;
      _sldInnerSlider.BindDataContext<double>("Value1", "InnerSlider");
      _sldInnerSlider.BindDataContext(c => c.Value1, (FilletSrfViewModel m) => m.InnerSlider);

      // Item order sets BlendDegreeIndex: index 0 is degree 3, 1 is degree 4 and 2 is degree 5.
      _blendDegreeDropdown = new DropDown { Width = 60 };
      _blendDegreeDropdown.Items.Add(3.ToString());
      _blendDegreeDropdown.Items.Add(4.ToString());
      _blendDegreeDropdown.Items.Add(5.ToString());
      _blendDegreeDropdown.SelectedValue = _viewModel.BlendDegreeIndex;
      _blendDegreeDropdown.SelectedIndexChanged += OnBlendDegreeChanged;
      _blendDegreeDropdown.BindDataContext(c => c.SelectedIndex, (FilletSrfViewModel m) => m.BlendDegreeIndex);
      
      // The trailing null cell takes up the spare width, so the 60-wide dropdown keeps its size
      // inside the 270-wide table.
      TableLayout tl = new TableLayout()
      {
        Width = stackWidth
      };
      tl.Rows.Add(new TableRow()
      {
        Cells = { _blendDegreeDropdown, null }
      });

      var layout = new PropertyLayout();
      layout.Spacing = new Size(5, 0);

      _degreeLabel = new Label() { Text = Localization.LocalizeString("Degree", 2062) };

      StackLayout slBlendDegree = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        VerticalContentAlignment = VerticalAlignment.Center,
        Spacing = 5,
        Items =
        {
          _degreeLabel, 
          null,
          tl
        }
      };

      //align
      StackLayout slTangent = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        VerticalContentAlignment = VerticalAlignment.Bottom,
        Spacing = 5,
        Items =
        {
          _tanSliderLabel,
          null,
          _sldTanSlider
        }
      };

      StackLayout slBulge = new StackLayout
      {
          Orientation = Orientation.Horizontal,
          VerticalContentAlignment = VerticalAlignment.Bottom,
          Spacing = 5,
          Padding = new Padding(0, 0, 0, 20),
          Items = {
            _innerSliderLabel,
            null,
            _sldInnerSlider
          }
      };

      var sliders = new StackLayout
      {
        Orientation = Orientation.Vertical,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Spacing = 5,
        Items = 
        { 
          slBlendDegree,
          slTangent,
          slBulge
        }
      };        
      
      _stackLayout.AddRange(new StackLayoutItem[]
      {
        slBlendType,
        sliders,
        checkboxLayout,
        buttonLayout
      });
    }

    /// <summary>
    /// After the content is built, EnableControls sets the first enabled state from the initial
    /// blend type and degree.
    /// </summary>
    protected virtual void InitializeComponents()
    {
      AddComponents(false);
      
      Content = new StackLayout(_stackLayout.ToArray())
      {
        Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Dialog),
        Spacing = 0,
        HorizontalContentAlignment = HorizontalAlignment.Left
      };

      EnableControls();      
    }

    /// <summary>
    /// The extension call runs only when Content exists.
    /// </summary>
    protected virtual void LocalizeAndRestore()
    {
      if(Content != null)
      {
        this.LocalizeAndRestore(typeof(SurfaceFilletForm));
      }
    }

    /// <summary>
    /// Detaching and reattaching the same Content makes Eto lay out the window again.
    /// </summary>
    private void ForceRelayout(Window window)
    {
      var temp = Content;
      Content = null;
      Content = temp;
    }

    /// <summary>
    /// AsyncInvoke queues the relayout to run after the current load handling returns.
    /// </summary>
    protected override void OnLoadComplete(EventArgs e)
    {
      base.OnLoadComplete(e);
      LocalizeAndRestore();

      // Let loading finish first, then force the controls to lay out again.
      Application.Instance.AsyncInvoke(() => ForceRelayout(this));
    }

    /// <summary>
    /// Reads the segmented control's SelectedIndex directly. For Deformable, the Bulge slider is
    /// enabled only for degree index above 0: degree 3 (index 0) disables it, while degree 4 or 5
    /// enables it.
    /// </summary>
    public virtual void EnableControls()
    {
      if(_segmentedBlendType.SelectedIndex == 1)
      {
        // Deformable
        _innerSliderLabel.Enabled = true;
        _tanSliderLabel.Enabled = true;
        _degreeLabel.Enabled = true;
        _blendDegreeDropdown.Enabled = true;
        _sldTanSlider.Enabled = true;
        if(_blendDegreeDropdown.SelectedIndex > 0)
        {
          _sldInnerSlider.Enabled = true;
          _innerSliderLabel.Enabled = true;
        }
        else
        {
          _sldInnerSlider.Enabled = false;
          _innerSliderLabel.Enabled = false;
        }
      }
      else
      {
        // Arc or G2 Blend
        _blendDegreeDropdown.Enabled = false;
        _sldTanSlider.Enabled = false;
        _sldInnerSlider.Enabled = false;
        _innerSliderLabel.Enabled = false;
        _tanSliderLabel.Enabled = false;
        _degreeLabel.Enabled = false;
      }
    }

    /// <summary>
    /// Reads BlendType from the view model, while EnableControls reads the segmented control's
    /// index.
    /// </summary>
    public void OnBlendTypeChanged(object sender, EventArgs e)
    {
      // Rhino Blend command doesn't continue across faces so don't give the user the option
      if(_viewModel.BlendType == 2)
      {
        _continueCheck.Enabled = false;  
      }
      else
      {
        _continueCheck.Enabled = true;
      }
      EnableControls();
    }

    public void OnBlendDegreeChanged(object sender, EventArgs e)
    {
    }

    /// <summary>
    /// The flag must be set before Close, or OnClosing would cancel the close and post another
    /// cancel.
    /// </summary>
    public void DoClose()
    {
      _CommandEnding = true;
      this.Close();
    }

    /// <summary>
    /// OK does not close the window; it posts Enter so Rhino finishes the command.
    /// </summary>
    public void OnOK(Object sender, EventArgs e)
    {
      RhinoApp.PostEnterEvent(RhinoDoc.ActiveDoc.RuntimeSerialNumber, false);
    }

    public void OnCancel(Object sender, EventArgs e)
    {
      RhinoApp.PostCancelEvent(RhinoDoc.ActiveDoc.RuntimeSerialNumber);
    }

    /// <summary>
    /// Picks display decimals from a radius's magnitude as 4 minus its count of integer digits,
    /// clamped to 0..4. For example, 12.5 gives floor(log10) = 1, so 2 digits and 2 decimals. 0.05
    /// gives -2 + 1 = -1 and 5 decimals, clamped to 4. 12345 gives 5 digits and -1, clamped to 0.
    /// Zero or negative radii return 2.
    /// </summary>
    protected int CalcDecimals(double radius)
    {
      int decimals = 2;
      if (radius > 0.0)
      {
        decimals = 4 - (((int)Math.Floor(Math.Log10(radius))) + 1);
        if (decimals < 0) decimals = 0;
        if (decimals > 4) decimals = 4;
      }
      return decimals;
    }
  }
}
