/*
 * Asks the user to confirm deleting annotation styles and returns the styles to delete. Show
 * builds the dialog, shows it modally over the parent, and reads DeleteList only when OK closed
 * it. The constructor pairs each in-use style with its own check box, so DeleteList can later join
 * every not-in-use style with the in-use styles whose boxes are ticked.
 */
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino.UI;

namespace Commands.UI.AnnotationStyles
{
  /// <summary>
  /// Modal dialog confirming the deletion of annotation styles. Styles no annotation uses are
  /// deleted on OK; styles annotations use are listed apart and deleted only when their check box
  /// is ticked (unticked at first).
  /// </summary>
  internal class ConfirmDeleteDialog : Dialog<bool>
  {
    /// <summary>False when cancelled; otherwise deleteList holds the styles to delete.</summary>
    public static bool Show(Control parent, List<StyleViewModel> inUse, List<StyleViewModel> notInUse, out List<StyleViewModel> deleteList)
    {
      // The using block disposes the dialog only after its result and check box states have been
      // read.
      using (var dlg = new ConfirmDeleteDialog(inUse, notInUse))
      {
        dlg.ShowModal(parent);
        // On cancel the out list is empty rather than null, so callers can iterate it either way.
        deleteList = dlg.Result ? dlg.DeleteList : new List<StyleViewModel>();
        return dlg.Result;
      }
    }

    readonly List<StyleViewModel> m_not_in_use;
    readonly List<KeyValuePair<CheckBox, StyleViewModel>> m_in_use;

    public ConfirmDeleteDialog(List<StyleViewModel> inUse, List<StyleViewModel> notInUse)
    {
      // Result starts false, so any close that does not pass through the OK handler reads as
      // cancel.
      Result = false;
      Resizable = false;
      Title = Localization.LocalizeString("Delete Annotation Styles", 1129);
      // Null lists become empty ones, so the count checks below and DeleteList need no null tests.
      m_not_in_use = notInUse ?? new List<StyleViewModel>();
      m_in_use = (inUse ?? new List<StyleViewModel>()).Select(s => new KeyValuePair<CheckBox, StyleViewModel>(new CheckBox { Text = s.Name, Checked = false }, s)).ToList();

      var layout = new StackLayout { Orientation = Orientation.Vertical, Spacing = StandardLayout.Spacing.Height, Padding = StandardLayout.Padding };
      // A section and its heading appear only when its list has items. With both lists empty, only
      // the buttons show, and OK returns an empty list.
      if (m_not_in_use.Count > 0)
      {
        layout.Items.Add(new Label { Text = Localization.LocalizeString("Delete these annotation styles?", 1130) });
        foreach (var style in m_not_in_use)
          layout.Items.Add(new Label { Text = "  " + style.Name });
      }
      if (m_in_use.Count > 0)
      {
        layout.Items.Add(new Label { Text = Localization.LocalizeString("These annotation styles are used by annotations. Check the ones to delete anyway:", 1131), Wrap = WrapMode.Word });
        foreach (var item in m_in_use)
          layout.Items.Add(item.Key);
      }

      OkButton = new Button { Text = Localization.LocalizeString("OK", 1141) };
      OkButton.Click += (sender, args) => Close(true);
      CancelButton = new Button { Text = Localization.LocalizeString("Cancel", 1142) };
      CancelButton.Click += (sender, args) => Close(false);
      // Enter triggers OK and Escape triggers Cancel.
      DefaultButton = OkButton;
      AbortButton = CancelButton;
      layout.Items.Add(new StackLayoutItem(new StackLayout { Orientation = Orientation.Horizontal, Spacing = StandardLayout.Spacing.Width, Items = { OkButton, CancelButton } }, HorizontalAlignment.Right));
      Content = layout;
    }

    /// <summary>One check box per style in use.</summary>
    public IEnumerable<CheckBox> InUseCheckBoxes => m_in_use.Select(item => item.Key);
    /// <summary>
    /// Checked is a nullable bool, so only ticked boxes count. For example, not-in-use A and B,
    /// plus in-use C ticked and D unticked, give [A, B, C], with the not-in-use styles first.
    /// </summary>
    public List<StyleViewModel> DeleteList => m_not_in_use.Concat(m_in_use.Where(item => item.Key.Checked == true).Select(item => item.Value)).ToList();
    public Button OkButton { get; }
    public Button CancelButton { get; }
  }
}
