// Stand-in for the CAD host program: its Invert command, which selects the visible, selectable objects that were not selected and unselects those that were.
using System.Linq;
using Rhino;
using Rhino.Commands;

namespace Host
{
  public class InvertCommand : Command
  {
    public override string EnglishName { get { return "Invert"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      foreach (var obj in doc.Objects.ToList())
      {
        if (obj.IsSelected(false) != 0) obj.Select(false);
        else if (obj.IsSelectable()) obj.Select(true);
      }
      return Result.Success;
    }
  }
}
