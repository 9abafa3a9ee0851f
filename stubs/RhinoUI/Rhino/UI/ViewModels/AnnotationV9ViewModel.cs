// Stand-in for the host's view model of the newer annotation editors (text engine V9).
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.UI.ViewModels
{
  public class AnnotationV9ViewModel : AnnotationViewModel
  {
    public AnnotationV9ViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
    public AnnotationV9ViewModel(uint id, RhinoDoc doc, AnnotationBase annotation, DimensionStyle dimstyle) : base(id, doc, annotation, dimstyle) { }
  }
}
