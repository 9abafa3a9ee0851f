// Stand-in for the host's panel style flags.
using System;

namespace Rhino.UI
{
  [Flags]
  public enum PanelStyles
  {
    None = 0,
    OnTop = 1,
    NoAutoSize = 2,
    Standard = 4,
    Document = 8,
    Dockbar = 16,
    Tool = 32,
    ToolWindow = 64,
    ShowTitleBar = 128,
    SimpleTitleBar = 256,
    TabPageControl = 512,
    ScrollingContent = 1024,
    Seamless = 2048,
    TransparentBackground = 4096
  }
}
