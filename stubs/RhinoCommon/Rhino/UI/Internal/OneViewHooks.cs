// Stand-in for the host's OneView hook: the host switches the mode through it.
using System;

namespace Rhino.UI.Internal
{
  public static class OneViewHooks
  {
    public static Action<bool> SetEnabled { get; set; }
  }
}
