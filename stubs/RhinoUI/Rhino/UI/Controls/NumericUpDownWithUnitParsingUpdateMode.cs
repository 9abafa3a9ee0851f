// Stand-in for the host's update modes of its unit-parsing number box.
using System;

namespace Rhino.UI.Controls
{
  [Flags]
  public enum NumericUpDownWithUnitParsingUpdateMode
  {
    None = 0,
    Immediate = 1,
    OnValid = 2,
    FocusLost = 4,
    ValueEdit = 8,
    FocusLost_ValueEdit = 12,
    Clicked = 16,
    Custom = 32,
    OnFocusLoss = 64,
    OnValueChanged = 128,
    OnEnter = 256,
    Increments = 512,
    Decimals = 1024,
    OnEndEditingAndScroll = 2048,
    ValueChanged = 4096,
    Always = 8192,
    Focus = 16384,
    OnValueChange = 32768,
    OnEnterOrLoseFocus = 65536,
    WhenDoneChanging = 131072
  }
}
