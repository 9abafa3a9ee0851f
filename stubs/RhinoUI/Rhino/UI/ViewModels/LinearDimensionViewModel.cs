// Stand-in for the host's view model of the linear dimension editor.
using Rhino.DocObjects;

namespace Rhino.UI.ViewModels
{
  public class LinearDimensionViewModel : AnnotationViewModel
  {
    public LinearDimensionViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
  }
}
