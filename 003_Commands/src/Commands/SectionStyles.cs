using Eto.Forms;
using Command = Rhino.Commands.Command;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.DialogPanels;

namespace Commands.Commands
{
  [CommandStyle(Style.Hidden)]
  public class SectionStyles : Command
  {
    public SectionStyles()
    {
      // Rhino only creates one instance of each command class defined in a
      // plug-in, so it is safe to store a refence in a static property.
      Instance = this;
    }

    ///<summary>The only instance of this command.</summary>
    public static SectionStyles Instance
    {
      get; private set;
    }

    ///<returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName
    {
      get { return "TestSectionStyles"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The default hatch patterns are loaded first so the random styles have patterns to choose
      // from.
      HatchGrid.LoadDefaultHatchPatterns(doc, false);
      
      // This generates 30 random section styles. The command is hidden from the command list and
      // exists for testing.
      SectionStyleManagerViewModel.GenerateRandomStyles(30, true);
      return Result.Success;
    }
  }
}
