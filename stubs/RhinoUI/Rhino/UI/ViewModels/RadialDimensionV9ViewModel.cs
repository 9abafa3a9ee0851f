// Stand-in for the host's view model of the newer radial dimension editor.
using Rhino.DocObjects;

namespace Rhino.UI.ViewModels
{
  public class RadialDimensionV9ViewModel : AnnotationV9ViewModel
  {
    public RadialDimensionV9ViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
  }
}
