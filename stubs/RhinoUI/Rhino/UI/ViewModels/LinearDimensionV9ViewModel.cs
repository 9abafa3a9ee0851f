// Stand-in for the host's view model of the newer linear dimension editor.
using Rhino.DocObjects;

namespace Rhino.UI.ViewModels
{
  public class LinearDimensionV9ViewModel : AnnotationV9ViewModel
  {
    public LinearDimensionV9ViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
  }
}
