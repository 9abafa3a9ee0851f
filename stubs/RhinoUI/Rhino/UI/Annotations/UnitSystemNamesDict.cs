// Stand-in for the host's display names of unit systems.
using System.Collections.Generic;

namespace Rhino.UI.Annotations
{
  public class UnitSystemNamesDict : Dictionary<UnitSystem, string>
  {
    /// <summary>Every unit system by its name, with spaces between the words.</summary>
    public UnitSystemNamesDict()
    {
      foreach (UnitSystem value in System.Enum.GetValues(typeof(UnitSystem)))
        this[value] = System.Text.RegularExpressions.Regex.Replace(value.ToString(), "(?<=[a-z])(?=[A-Z])", " ");
    }
  }
}
