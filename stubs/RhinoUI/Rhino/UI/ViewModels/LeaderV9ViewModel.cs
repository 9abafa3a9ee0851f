// Stand-in for the host's view model of the newer leader editor.
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.UI.ViewModels
{
  public class LeaderV9ViewModel : AnnotationV9ViewModel
  {
    public LeaderV9ViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
    public LeaderV9ViewModel(uint id, RhinoDoc doc, Leader leader, DimensionStyle dimstyle) : base(id, doc, leader, dimstyle) { }
  }
}
