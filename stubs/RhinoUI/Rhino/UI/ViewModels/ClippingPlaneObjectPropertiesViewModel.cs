// Stand-in for the host's clipping-plane object properties view model: the ids of the clipping planes it was shown for.
using System;
using System.Collections.Generic;

namespace Rhino.UI.ViewModels
{
  public class ClippingPlaneObjectPropertiesViewModel
  {
    /// <summary>The clipping planes selected when the page was last shown; null until then.</summary>
    public static List<Guid> SelectedClippingPlaneIds { get; set; }
  }
}
