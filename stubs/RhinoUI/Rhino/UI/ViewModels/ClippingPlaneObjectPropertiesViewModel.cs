// Stand-in for the host's clipping-plane object properties view model: the ids of the clipping planes it was shown for.
using System;
using System.Collections.Generic;

namespace Rhino.UI.ViewModels
{
  public class ClippingPlaneObjectPropertiesViewModel
  {
    /// <summary>The clipping planes selected when the page was last shown; null until then.</summary>
    public static List<Guid> SelectedClippingPlaneIds { get; set; }
    /// <summary>The clipping planes and the section style the page offers a new style for; null until the page sets them.</summary>
    public static DocObjects.RhinoObject[] DefaultRhinoObjects { get; set; }
    public static DocObjects.SectionStyle DefaultSectionStyle { get; set; }
    /// <summary>The section style dialog open from the page, if any.</summary>
    public static DialogPanels.SectionStyleCommandDialog StyleDialog { get; set; }
  }
}
