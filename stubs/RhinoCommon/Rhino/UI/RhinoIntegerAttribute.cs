// Stand-in for the host's marker of a view-model property shown as a command-line whole-number option.
namespace Rhino.UI
{
  [System.AttributeUsage(System.AttributeTargets.Property)]
  public class RhinoIntegerAttribute : RhinoCommandLineAttribute
  {
    public RhinoIntegerAttribute(int order) : base(order) { }
    public int MinValue { get; set; } = int.MinValue;
    public int MaxValue { get; set; } = int.MaxValue;
  }
}
