// Stand-in for the host's marker of a view-model property shown as a command-line number option.
namespace Rhino.UI
{
  [System.AttributeUsage(System.AttributeTargets.Property)]
  public class RhinoNumberAttribute : RhinoCommandLineAttribute
  {
    public RhinoNumberAttribute(int order) : base(order) { }
    public double MinValue { get; set; } = double.MinValue;
    public double MaxValue { get; set; } = double.MaxValue;
  }
}
