using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI;

namespace Commands.UI.AnnotationStyles
{
  /// <summary>
  /// Modal dialog that picks a style to start from. Without styles to match it makes a new style:
  /// a copy of the chosen style under a new name. With styles to match it gives the chosen style's
  /// settings, which the caller copies onto them.
  /// </summary>
  internal class NewStyleDialog : Dialog<bool>
  {
    /// <summary>
    /// Null when the dialog is cancelled. The new style has a new id and is in no table yet.
    /// </summary>
    public static DimensionStyle GetNewStyle(StylesViewModel styles, Control parent, IEnumerable<StyleViewModel> matchStyles)
    {
      if (styles?.AnnotationStyles == null)
        return null;
      using (var dlg = new NewStyleDialog(styles, matchStyles?.ToList()))
      {
        dlg.ShowModal(parent);
        return dlg.Result ? dlg.NewStyle : null;
      }
    }

    readonly StylesViewModel m_styles;
    readonly List<StyleViewModel> m_sources;
    readonly bool m_match;

    public NewStyleDialog(StylesViewModel styles, List<StyleViewModel> matchStyles)
    {
      m_styles = styles;
      m_match = matchStyles != null;
      // A style is not matched to itself, so the selected styles are not offered as sources.
      m_sources = styles.AnnotationStyles.Where(s => !m_match || !matchStyles.Contains(s)).ToList();
      Result = false;
      Resizable = false;
      Title = m_match ? Localization.LocalizeString("Match Annotation Style", 1116) : Localization.LocalizeString("New Annotation Style", 1117);

      SourceDropDown = new DropDown { DataStore = m_sources.Select(s => s.Name).Cast<object>().ToList() };
      var current = m_sources.IndexOf(styles.Current);
      SourceDropDown.SelectedIndex = current >= 0 ? current : (m_sources.Count > 0 ? 0 : -1);

      NameTextBox = new TextBox { Text = styles.Document?.DimStyles.GetUnusedStyleName() ?? string.Empty, Visible = !m_match };

      OkButton = new Button { Text = Localization.LocalizeString("OK", 1118) };
      OkButton.Click += (sender, args) => OnOk();
      CancelButton = new Button { Text = Localization.LocalizeString("Cancel", 1119) };
      CancelButton.Click += (sender, args) => Close(false);
      DefaultButton = OkButton;
      AbortButton = CancelButton;

      var layout = new TableLayout { Padding = StandardLayout.Padding, Spacing = StandardLayout.Spacing };
      layout.Rows.Add(new TableRow(new Label { Text = m_match ? Localization.LocalizeString("Match properties from", 1120) : Localization.LocalizeString("Based on", 1121) }, SourceDropDown));
      if (!m_match)
        layout.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Name", 1122) }, NameTextBox));
      layout.Rows.Add(new TableRow(null, new StackLayout { Orientation = Orientation.Horizontal, Spacing = StandardLayout.Spacing.Width, Items = { OkButton, CancelButton } }));
      Content = layout;
    }

    public DropDown SourceDropDown { get; }
    public TextBox NameTextBox { get; }
    public Button OkButton { get; }
    public Button CancelButton { get; }

    /// <summary>The style made when OK was pressed.</summary>
    public DimensionStyle NewStyle { get; private set; }

    /// <summary>Shown when OK finds the name refused; the dialog stays open.</summary>
    public string Error { get; private set; }

    void OnOk()
    {
      var index = SourceDropDown.SelectedIndex;
      if (index < 0 || index >= m_sources.Count)
        return;
      var source = m_sources[index].DimensionStyleGet;
      if (m_match)
      {
        NewStyle = source.Duplicate();
        Close(true);
        return;
      }
      var name = NameTextBox.Text?.Trim();
      if (string.IsNullOrEmpty(name) || !ModelComponent.IsValidComponentName(name))
        Error = Localization.LocalizeString("The name is not a valid annotation style name.", 1123);
      else if (m_styles.ContainsStyleNamed(name) || m_styles.Document?.DimStyles.FindName(name) != null)
        Error = Localization.LocalizeString("An annotation style with this name already exists.", 1124);
      else
        Error = null;
      if (Error != null)
      {
        Dialogs.ShowMessage(this, Error, Title, ShowMessageButton.OK, ShowMessageIcon.Error);
        return;
      }
      NewStyle = source.Duplicate(name, Guid.NewGuid(), Guid.Empty);
      Close(true);
    }
  }
}
