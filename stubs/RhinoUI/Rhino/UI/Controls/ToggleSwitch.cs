// Stand-in for the host's on/off switch: a check box with IsOn.
using System;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class ToggleSwitch : CheckBox
  {
    public ToggleSwitch() { CheckedChanged += (s, e) => IsOnChanged?.Invoke(this, EventArgs.Empty); }
    public bool IsOn { get { return Checked == true; } set { Checked = value; } }
    public event EventHandler<EventArgs> IsOnChanged;
    /// <summary>The state the switch shows.</summary>
    public bool DefaultState { get { return IsOn; } set { IsOn = value; } }
  }
}
