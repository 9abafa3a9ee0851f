// Stand-in for the host's plain dialog: an Eto dialog with OK and Cancel buttons under its content.
using Eto.Forms;

namespace Rhino.UI.Forms
{
  public class BaseDialog : Dialog
  {
    public BaseDialog()
    {
      var ok = new Button { Text = Localization.LocalizeString("OK", 0) };
      var cancel = new Button { Text = Localization.LocalizeString("Cancel", 0) };
      ok.Click += (s, e) => Close();
      cancel.Click += (s, e) => Close();
      PositiveButtons.Add(ok);
      NegativeButtons.Add(cancel);
      DefaultButton = ok;
      AbortButton = cancel;
    }
  }
}
