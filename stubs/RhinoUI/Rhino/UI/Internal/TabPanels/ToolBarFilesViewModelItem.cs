// Stand-in for one entry of the host's list of loaded toolbar files.
namespace Rhino.UI.Internal.TabPanels
{
  public class ToolBarFilesViewModelItem
  {
    public ToolBarFilesViewModelItem(ToolBarFileController file) { File = file; }
    public ToolBarFileController File { get; }
    public override string ToString() { return File.ToString(); }
  }
}
