// Stand-in for the host's floating form bound to a tether: the tether is its data context, and the
// form closes when the tether does.
using System;
using Eto.Forms;

namespace Rhino.UI.Tether
{
  public class TetheredForm : Form
  {
    public TetheredForm(Tether tether)
    {
      Tether = tether;
      DataContext = tether;
      ShowInTaskbar = false;
      if (tether != null) tether.Closed += OnTetherClosed;
    }
    public Tether Tether { get; }

    void OnTetherClosed(object sender, EventArgs e)
    {
      Tether.Closed -= OnTetherClosed;
      Close();
    }
  }
}
