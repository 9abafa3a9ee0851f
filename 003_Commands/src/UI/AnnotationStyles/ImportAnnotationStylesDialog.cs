/*
 * Asks which annotation styles of a file to import. Show builds the dialog, shows it modally over
 * the parent, and reads CheckedStyles only when OK closed it. The constructor drops null styles
 * and pairs each remaining style with a check box in a scrolling list. CheckedStyles later keeps
 * the pairs whose boxes are still ticked.
 */
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI;

namespace Commands.UI.AnnotationStyles
{
  /// <summary>
  /// Modal dialog listing the annotation styles of a file, each with a check box (all checked at
  /// first); OK gives the checked ones.
  /// </summary>
  internal class ImportAnnotationStylesDialog : Dialog<bool>
  {
    /// <summary>False when cancelled; the chosen styles keep the file's order.</summary>
    public static bool Show(Control parent, IEnumerable<DimensionStyle> fileStyles, out List<DimensionStyle> userStyles)
    {
      using (var dlg = new ImportAnnotationStylesDialog(fileStyles))
      {
        dlg.ShowModal(parent);
        // On cancel the out list is empty rather than null.
        userStyles = dlg.Result ? dlg.CheckedStyles : new List<DimensionStyle>();
        return dlg.Result;
      }
    }

    readonly List<KeyValuePair<CheckBox, DimensionStyle>> m_items;

    public ImportAnnotationStylesDialog(IEnumerable<DimensionStyle> fileStyles)
    {
      // Result starts false, so any close that does not pass through the OK handler reads as
      // cancel.
      Result = false;
      Title = Localization.LocalizeString("Import Annotation Styles", 1125);
      // A null sequence becomes empty and null entries are skipped, so every check box has a style
      // behind it.
      m_items = (fileStyles ?? Enumerable.Empty<DimensionStyle>()).Where(s => s != null)
        .Select(s => new KeyValuePair<CheckBox, DimensionStyle>(new CheckBox { Text = s.Name, Checked = true }, s)).ToList();

      var list = new StackLayout { Orientation = Orientation.Vertical, Spacing = StandardLayout.Spacing.Height };
      foreach (var item in m_items)
        list.Items.Add(item.Key);

      OkButton = new Button { Text = Localization.LocalizeString("OK", 1126) };
      OkButton.Click += (sender, args) => Close(true);
      CancelButton = new Button { Text = Localization.LocalizeString("Cancel", 1127) };
      CancelButton.Click += (sender, args) => Close(false);
      DefaultButton = OkButton;
      AbortButton = CancelButton;

      Content = new TableLayout
      {
        Padding = StandardLayout.Padding,
        Spacing = StandardLayout.Spacing,
        Rows =
        {
          new Label { Text = Localization.LocalizeString("Annotation styles to import:", 1128) },
          new TableRow(new Scrollable { Content = list, Border = BorderType.Bezel }) { ScaleHeight = true },
          new TableRow(new StackLayout { Orientation = Orientation.Horizontal, Spacing = StandardLayout.Spacing.Width, Items = { null, OkButton, CancelButton } })
        }
      };
    }

    /// <summary>One check box per style of the file.</summary>
    public IEnumerable<CheckBox> CheckBoxes => m_items.Select(item => item.Key);
    /// <summary>
    /// Only ticked boxes count, in file order. For example, file styles A, B, C with B unticked
    /// give [A, C].
    /// </summary>
    public List<DimensionStyle> CheckedStyles => m_items.Where(item => item.Key.Checked == true).Select(item => item.Value).ToList();
    public Button OkButton { get; }
    public Button CancelButton { get; }
  }
}
