/*
 * Names the light and dark display appearances, each tagged with its lowercase name through
 * EnumValueName.
 */
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Serialization;


#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code.Display
{
  public enum Appearance
  {
    [EnumValueName("light")] Light,
    [EnumValueName("dark")] Dark
  }
}
#pragma warning restore CS1591, CS1572, CS1573
