// Stand-in for the host's Windows Forms dialog helpers: a semi-modal dialog is shown modally over its owner.
using System.Windows.Forms;

namespace RhinoWindows.Forms
{
  public static class FormUtilities
  {
    public static DialogResult ShowSemiModal(Form form, IWin32Window owner)
    {
      return owner == null ? form.ShowDialog() : form.ShowDialog(owner);
    }
  }
}
