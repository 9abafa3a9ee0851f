// Stand-in for the host's base of the markers that put view-model properties on the command line.
namespace Rhino.UI
{
  public abstract class RhinoCommandLineAttribute : System.Attribute
  {
    protected RhinoCommandLineAttribute(int order) { Order = order; }
    /// <summary>The place of the option among the others.</summary>
    public int Order { get; }
    /// <summary>The view-model property holding the option's name (the property's own name when unset).</summary>
    public string NameProperty { get; set; }
    /// <summary>The view-model property holding the prompt shown when the option is picked.</summary>
    public string PromptProperty { get; set; }
  }
}
