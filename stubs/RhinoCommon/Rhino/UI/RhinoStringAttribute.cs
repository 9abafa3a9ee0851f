// Stand-in for the host's marker of a view-model property shown as a command-line option that asks for a line of text.
namespace Rhino.UI
{
  [System.AttributeUsage(System.AttributeTargets.Property)]
  public class RhinoStringAttribute : RhinoCommandLineAttribute
  {
    /// <param name="order">The place of the option among the others.</param>
    /// <param name="acceptNothing">Whether Enter with no text is taken (as an empty string).</param>
    public RhinoStringAttribute(int order, bool acceptNothing) : base(order) { AcceptNothing = acceptNothing; }
    public bool AcceptNothing { get; }
  }
}
