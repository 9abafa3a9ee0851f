using Eto.Forms;
using Rhino.UI;

namespace Commands.UI.DocumentProperties
{
  /// <summary>
  /// One row of a hatch pattern import list: whether the pattern is to be imported, and the grid
  /// that shows the rows (a check box of a selected row sets all the selected rows).
  /// </summary>
  class HatchImport : ViewModel
  {
    bool m_selected;

    public bool Selected
    {
      get => m_selected;
      set => SetProperty(value, ref m_selected);
    }

    public GridView Grid { get; set; }
  }
}
