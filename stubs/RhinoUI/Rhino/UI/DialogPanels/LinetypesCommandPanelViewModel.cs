// Stand-in for the view model of the host's Linetypes command panel, kept in the document's runtime data: the unit the pattern lengths show in.
namespace Rhino.UI.DialogPanels
{
  public class LinetypesCommandPanelViewModel : ViewModel
  {
    int m_selected_pattern_unit_index;
    /// <summary>0 shows pattern lengths in inches, 1 in millimeters.</summary>
    public int SelectedPatternUnitIndex { get => m_selected_pattern_unit_index; set => SetProperty(value, ref m_selected_pattern_unit_index); }
  }
}
