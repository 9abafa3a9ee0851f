// Stand-in for the host's view model of the earlier text editor: the same text, font and text object settings as
// the newer one.
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.UI.ViewModels
{
  public class RTextViewModel : TextV9ViewModel
  {
    public RTextViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
    public RTextViewModel(uint id, RhinoDoc doc, TextEntity text, DimensionStyle dimstyle) : base(id, doc, text, dimstyle) { }
  }
}
