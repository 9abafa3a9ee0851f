// Stand-in for the host's view model of the radial dimension editor.
using Rhino.DocObjects;

namespace Rhino.UI.ViewModels
{
  public class RadialDimensionViewModel : AnnotationViewModel
  {
    public RadialDimensionViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
  }
}
