// Stand-in for the host's command style attribute.
using System;

namespace Rhino.Commands
{
  [AttributeUsage(AttributeTargets.Class)]
  public sealed class CommandStyleAttribute : Attribute
  {
    public CommandStyleAttribute(Style style) { Styles = style; }
    public Style Styles { get; }
  }
}
