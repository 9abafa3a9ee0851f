// Stand-in for the host's marker of a view-model property shown as a command-line on/off option.
namespace Rhino.UI
{
  [System.AttributeUsage(System.AttributeTargets.Property)]
  public class RhinoToggleAttribute : RhinoCommandLineAttribute
  {
    public RhinoToggleAttribute(int order) : base(order) { }
    public string OffValue { get; set; } = "No";
    public string OnValue { get; set; } = "Yes";
    /// <summary>The view-model properties holding the off and on words (OffValue and OnValue when unset).</summary>
    public string OffProperty { get; set; }
    public string OnProperty { get; set; }
  }
}
