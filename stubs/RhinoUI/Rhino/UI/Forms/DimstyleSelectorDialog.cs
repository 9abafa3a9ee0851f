// Stand-in for the host's annotation style picker: a list of the style names.
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;

namespace Rhino.UI.Forms
{
  public class DimstyleSelectorDialog : Dialog<bool>
  {
    readonly ListBox m_list;

    public DimstyleSelectorDialog(IEnumerable<string> names, string selectedName)
    {
      Title = Localization.LocalizeString("Annotation Style", 0);
      m_list = new ListBox();
      foreach (var name in names ?? Enumerable.Empty<string>()) m_list.Items.Add(name);
      m_list.SelectedKey = selectedName;
      var ok = new Button { Text = "OK" };
      ok.Click += (sender, e) => Close(true);
      var cancel = new Button { Text = "Cancel" };
      cancel.Click += (sender, e) => Close(false);
      DefaultButton = ok;
      AbortButton = cancel;
      PositiveButtons.Add(ok);
      NegativeButtons.Add(cancel);
      Content = m_list;
    }

    public ListBox List => m_list;
    public string SelectedDimstyleName => m_list.SelectedKey;
  }
}
