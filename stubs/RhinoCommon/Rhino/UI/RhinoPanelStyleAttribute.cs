// Stand-in for the host's panel style attribute.
using System;

namespace Rhino.UI
{
  [AttributeUsage(AttributeTargets.Class)]
  public sealed class RhinoPanelStyleAttribute : Attribute
  {
    public RhinoPanelStyleAttribute(PanelStyles styles) { Styles = styles; }
    public PanelStyles Styles { get; }
  }
}
