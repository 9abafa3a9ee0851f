// Stand-in for the host's mode of an annotation editor: making a new annotation, editing picked ones, or either.
namespace Rhino.UI.ViewModels
{
  public enum Cep
  {
    None = 0,
    On = 1,
    Edit = 2,
    CreateOrEdit = 3
  }
}
