// Stand-in for the host's view model of the angular dimension editor.
using Rhino.DocObjects;

namespace Rhino.UI.ViewModels
{
  public class AngularDimensionViewModel : AnnotationViewModel
  {
    public AngularDimensionViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
  }
}
