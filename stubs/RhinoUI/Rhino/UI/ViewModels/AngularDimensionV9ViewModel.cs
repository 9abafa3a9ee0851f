// Stand-in for the host's view model of the newer angular dimension editor.
using Rhino.DocObjects;

namespace Rhino.UI.ViewModels
{
  public class AngularDimensionV9ViewModel : AnnotationV9ViewModel
  {
    public AngularDimensionV9ViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
  }
}
