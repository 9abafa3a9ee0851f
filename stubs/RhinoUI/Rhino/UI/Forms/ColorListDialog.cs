// Stand-in for the host's colour list dialog: only its handler interface is named by callers.
namespace Rhino.UI.Forms
{
  public class ColorListDialog
  {
    /// <summary>The platform handler of the dialog.</summary>
    public interface IHandler
    {
    }
  }
}
