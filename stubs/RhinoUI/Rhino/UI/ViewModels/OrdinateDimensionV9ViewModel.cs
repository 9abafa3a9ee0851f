// Stand-in for the host's view model of the newer ordinate dimension editor.
using Rhino.DocObjects;

namespace Rhino.UI.ViewModels
{
  public class OrdinateDimensionV9ViewModel : AnnotationV9ViewModel
  {
    public OrdinateDimensionV9ViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
  }
}
