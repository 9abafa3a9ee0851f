using Rhino;
using Rhino.Commands;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestAddDefaultLightToDoc : Command
  {
    public TestAddDefaultLightToDoc()
    {
      TheCommand = this;
    }

    ///<summary>The only instance of the TestAddDefaultLightToDoc command.</summary>
    public static TestAddDefaultLightToDoc TheCommand { get; private set; }

    ///<returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName => "TestAddDefaultLightToDoc";

    /// <summary>
    /// Adds a copy of the document's default light as a real light object. If there is no default
    /// light, nothing is added, and the command still reports success.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var defaultLight = doc.Lights.DefaultLight;
      if (null != defaultLight)
      {
        doc.Lights.Add(defaultLight.LightGeometry, defaultLight.Attributes);
      }
      return Result.Success;
    }
  }
}
