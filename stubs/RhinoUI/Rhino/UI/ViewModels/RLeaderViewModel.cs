// Stand-in for the host's view model of the leader editor.
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.UI.ViewModels
{
  public class RLeaderViewModel : AnnotationViewModel
  {
    public RLeaderViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
    public RLeaderViewModel(uint id, RhinoDoc doc, Leader leader, DimensionStyle dimstyle) : base(id, doc, leader, dimstyle) { }
  }
}
