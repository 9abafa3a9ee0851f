using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestOptIntegerCommand : Command
  {
    public override string EnglishName => "TestOptIntegerCommand";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      int count = 0;
      double scale = 0.1;

      GetOption go = new GetOption();
      GetResult result;
      do
      {
        // Clear previous content
        go.ClearCommandOptions();
        go.SetCommandPrompt("Set options");

        // Define an integer option
        int idxIntOpt = -1;
        // The lower limit of 0 keeps the count from going negative.
        OptionInteger intOption = new OptionInteger(count, 0, int.MaxValue);
        idxIntOpt = go.AddOptionInteger("NumberOfItems", ref intOption);

        // Add a number option
        int idxDblOpt = -1;
        // Scaling is clamped to [0, 1].
        OptionDouble dblOption = new OptionDouble(scale, 0.0, 1.0);
        idxDblOpt = go.AddOptionDouble("Scaling", ref dblOption);

        result = go.Get();
        // Each pass rebuilds the options, so the indices are compared against the ones from this
        // pass.
        if (result == GetResult.Option)
        {
          // Check if option is pressed and update the local variables
          if( go.OptionIndex() == idxIntOpt )
            count = (int)go.Option().CurrentNumericValue;
          if(go.OptionIndex() == idxDblOpt)
            scale = go.Option().CurrentNumericValue;
        }

        // The get reads and writes the options, so they are released only after it and its result
        // are done; the options are rebuilt from count and scale on each pass.
        intOption.Dispose();
        dblOption.Dispose();
      } while (result != GetResult.Cancel);

      return Result.Success;
    }
  }
}
