// Stand-in for the host's marker of a view-model property shown as a command-line option that runs the property's command.
namespace Rhino.UI
{
  [System.AttributeUsage(System.AttributeTargets.Property)]
  public class RhinoActionAttribute : RhinoCommandLineAttribute
  {
    public RhinoActionAttribute(int order) : base(order) { }
    
  }
}
