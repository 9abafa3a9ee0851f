using Eto.Forms;

namespace Commands.UI.EndAnalysis
{
  /// <summary>
  /// An End analysis option check box: a right click leaves only this option on (or, when it is
  /// already the only one on, turns them all on) through the view model.
  /// </summary>
  public class EndAnalysisCheckBox : CheckBox
  {
    protected override void OnMouseDown(MouseEventArgs e)
    {
      if (e.Buttons == MouseButtons.Alternate && DataContext is EndAnalysisViewModel vm)
      {
        vm.DetermineRightClickCheckStates(this);
        e.Handled = true;
        return;
      }
      base.OnMouseDown(e);
    }
  }
}
