// Stand-in for the host's view-model base of a command's panel: a view model bound to the document the command runs in.
namespace Rhino.UI
{
  public class CommandViewModel : ViewModel
  {
    public CommandViewModel(RhinoDoc doc) { Document = doc; UnitsDistanceDisplayAndPrecisionFromDoc(doc); }
    /// <summary>The document the command runs in.</summary>
    public RhinoDoc Document { get; }
  }
}
