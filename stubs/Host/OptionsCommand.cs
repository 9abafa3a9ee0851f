// Stand-in for the CAD host program: its Options command, a dialog of the Options pages the loaded
// plug-ins register.
using Rhino;
using Rhino.Commands;

namespace Host
{
  public class OptionsCommand : Command
  {
    public override string EnglishName { get { return "Options"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var pages = OptionsPageCommand.Pages();
      if (pages.Count == 0)
      {
        RhinoApp.WriteLine("No options pages.");
        return Result.Nothing;
      }
      return OptionsPageCommand.ShowPages(pages, "Options") ? Result.Success : Result.Cancel;
    }
  }
}
