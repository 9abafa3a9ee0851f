// Stand-in for the host's command-line colour option value.
using System.Drawing;

namespace Rhino.Input.Custom
{
  public class OptionColor
  {
    public OptionColor(Color initialValue) { CurrentValue = initialValue; }
    public Color CurrentValue { get; set; }
  }
}
