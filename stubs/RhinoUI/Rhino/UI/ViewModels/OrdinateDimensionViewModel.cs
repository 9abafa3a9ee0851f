// Stand-in for the host's view model of the ordinate dimension editor.
using Rhino.DocObjects;

namespace Rhino.UI.ViewModels
{
  public class OrdinateDimensionViewModel : AnnotationViewModel
  {
    public OrdinateDimensionViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
  }
}
