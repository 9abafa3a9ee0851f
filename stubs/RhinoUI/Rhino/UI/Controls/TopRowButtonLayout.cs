// Stand-in for the host's row of panel buttons: a grid of its items laid out in one row.
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class TopRowButtonLayout : ControlGridLayout
  {
    public TopRowButtonLayout()
    {
      m_stack.Spacing = 2;
    }
    public bool CenterAlign { get; set; } = true;
  }
}
