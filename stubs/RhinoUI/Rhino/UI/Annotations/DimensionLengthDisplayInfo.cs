// Stand-in for the host's entry of a length display format in the annotation style lists.
using Rhino.DocObjects;

namespace Rhino.UI.Annotations
{
  public class DimensionLengthDisplayInfo
  {
    public DimensionLengthDisplayInfo(DimensionStyle.LengthDisplay display)
    {
      DimensionLengthDisplay = display;
    }

    public DimensionStyle.LengthDisplay DimensionLengthDisplay { get; }

    /// <summary>The format's name (the key the lists select by).</summary>
    public string DimensionLengthDisplayName => DimensionLengthDisplay.ToString();

    /// <summary>The format's name, with spaces between the words.</summary>
    public string LocalizedDescription => System.Text.RegularExpressions.Regex.Replace(DimensionLengthDisplayName, "(?<=[a-z])(?=[A-Z])", " ");
  }
}
