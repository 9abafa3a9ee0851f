using Rhino;
using Rhino.Commands;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Hidden command that turns the plug-in's test pages of the Properties panel on or off; the
  /// pages ask the one instance whether to show.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestShowTestPropertiesPanels : Command
  {
    public TestShowTestPropertiesPanels()
    {
      Instance = this;
    }

    ///<summary>The only instance of the command.</summary>
    public static TestShowTestPropertiesPanels Instance { get; private set; }

    public override string EnglishName => nameof(TestShowTestPropertiesPanels);

    /// <summary>Whether the test pages show; off until the command turns them on.</summary>
    public bool Show { get; private set; }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Show = !Show;
      RhinoApp.WriteLine("Test properties pages are now " + (Show ? "shown" : "hidden") + ".");
      return Result.Success;
    }
  }
}
