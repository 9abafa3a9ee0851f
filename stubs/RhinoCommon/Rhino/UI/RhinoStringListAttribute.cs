// Stand-in for the host's marker of a view-model list of strings shown as a command-line list option; the pick goes to an index property.
namespace Rhino.UI
{
  [System.AttributeUsage(System.AttributeTargets.Property)]
  public class RhinoStringListAttribute : RhinoCommandLineAttribute
  {
    public RhinoStringListAttribute(int order, string selectedIndexProperty) : base(order) { SelectedIndexProperty = selectedIndexProperty; }
    /// <summary>The view-model property holding the index of the picked string.</summary>
    public string SelectedIndexProperty { get; }
  }
}
