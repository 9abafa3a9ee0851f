/*
 * Opens a dialog that groups the document's live top-level annotation styles by their current
 * font, then lets the user tick groups and apply one replacement font to them. The dialog's rows,
 * its replacement picker and the Bold/Italic/Underline toggles together define the font that Apply
 * writes to every ticked style. After each Apply the rows are rebuilt, so styles move into the
 * group of their new font. The dialog counts the styles it modified across all Apply clicks, and
 * the command reports success only when that count is above zero.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.UI.Annotations;
using Rhino.UI.Controls;
using Font = Rhino.DocObjects.Font;

namespace Commands.TestCommands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestSetAnnotationStyleFont : Rhino.Commands.Command
  {
    public override string EnglishName => "TestSetAnnotationStyleFont";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Uses the same filter as BuildGroupRows. Without this check the dialog would open with no
      // rows to tick.
      if (!doc.DimStyles.Any(s => !s.IsDeleted && !s.IsChild))
      {
        RhinoApp.WriteLine("No annotation styles to modify.");
        return Result.Nothing;
      }

      var dlg = new PickFontGroupsAndReplacementDialog(doc);
      dlg.ShowModal(RhinoEtoApp.MainWindow);
      // Close sets the dialog result to false, so the outcome is read from TotalUpdated instead.
      // Any successful Apply counts as Success even if the user closes afterwards.
      return dlg.TotalUpdated > 0 ? Result.Success : Result.Cancel;
    }
  }

  // Grouped picker: one CheckBox per distinct source font (name + style),
  // covering one or more annotation styles. Rows are rebuilt after each
  // Apply against the current annotation style fonts.
  class PickFontGroupsAndReplacementDialog : Dialog<bool>
  {
    readonly RhinoDoc m_doc;
    readonly List<FontGroupRow> m_groupRows = new List<FontGroupRow>();
    readonly StackLayout m_groupStack;

    DropDown m_quartetDropDown;
    ToggleButton m_boldBtn;
    ToggleButton m_italicBtn;
    ToggleButton m_underlineBtn;

    public int TotalUpdated { get; private set; }

    /// <summary>
    /// Expands each ticked row into the Ids of all the styles it covers. Ids are stored rather than
    /// style objects so that DoApply can fetch fresh copies from the table.
    /// </summary>
    List<Guid> CheckedStyleIds => m_groupRows
      .Where(r => r.Check.Checked == true)
      .SelectMany(r => r.Styles.Select(s => s.Id))
      .ToList();

    /// <summary>
    /// Returns null when no quartet is selected or when Functions.RhinoFont gives no font for the
    /// selected name and bold/italic flags. DoApply treats null as nothing to do.
    /// </summary>
    Font ReplacementFont
    {
      get
      {
        var name = m_quartetDropDown?.SelectedKey;
        if (string.IsNullOrEmpty(name))
          return null;

        var template = Functions.RhinoFont(name, m_boldBtn.Checked, m_italicBtn.Checked);
        if (template is null)
          return null;

        // Underline is not part of the lookup, so the template is reused only when its underline
        // flag already matches the toggle.
        var wantUnderline = m_underlineBtn.Checked;
        if (wantUnderline == template.Underlined)
          return template;

        // Builds a copy of the template that keeps its face, weight, slant and strikeout and
        // changes only the underline flag.
        var style = template.Italic ? Font.FontStyle.Italic : Font.FontStyle.Upright;
        return new Font(template.LogfontName, template.Weight, style, wantUnderline, template.Strikeout);
      }
    }

    public PickFontGroupsAndReplacementDialog(RhinoDoc doc)
    {
      m_doc = doc;

      Title = "Set font on annotation styles";
      MinimumSize = new Size(420, 480);
      Resizable = true;
      // Starts false so that closing the dialog any other way also reports false.
      Result = false;

      m_groupStack = new StackLayout
      {
        Orientation = Orientation.Vertical,
        Spacing = 2,
        HorizontalContentAlignment = HorizontalAlignment.Stretch
      };

      var checkAllButton = new Button { Text = "All" };
      checkAllButton.Click += (sender, e) =>
      {
        foreach (var row in m_groupRows)
          row.Check.Checked = true;
      };
      var checkNoneButton = new Button { Text = "None" };
      checkNoneButton.Click += (sender, e) =>
      {
        foreach (var row in m_groupRows)
          row.Check.Checked = false;
      };

      m_quartetDropDown = new DropDown
      {
        ItemKeyBinding = Binding.Delegate((FontQuartet f) => f.QuartetName),
        ItemTextBinding = Binding.Delegate((FontQuartet f) => f.QuartetName),
        DataStore = Functions.FontQuartets
      };
      m_quartetDropDown.FormatItem += (sender, e) =>
        AnnotationPanel.FormatFontDropDownItems(e, m_quartetDropDown);

      m_boldBtn = new ToggleButton { Image = AnnotationPanel.GetImage(ToggleButtonType.Bold), Style = "noborder" };
      m_italicBtn = new ToggleButton { Image = AnnotationPanel.GetImage(ToggleButtonType.Italic), Style = "noborder" };
      m_underlineBtn = new ToggleButton { Image = AnnotationPanel.GetImage(ToggleButtonType.Underline), Style = "noborder" };

      // Seeding sets the dropdown's key before the SelectedKeyChanged handler is attached. The
      // explicit UpdateBoldItalicEnabled call therefore initialises the button states.
      BuildGroupRows(seedReplacementPicker: true);
      UpdateBoldItalicEnabled();

      m_quartetDropDown.SelectedKeyChanged += (sender, e) => UpdateBoldItalicEnabled();

      var applyButton = new Button { Text = "Apply" };
      applyButton.Click += (sender, e) => DoApply();

      var closeButton = new Button { Text = "Close" };
      closeButton.Click += (sender, e) =>
      {
        Result = false;
        Close();
      };

      DefaultButton = applyButton;
      AbortButton = closeButton;

      var layout = new TableLayout
      {
        Padding = new Padding(10),
        Spacing = new Size(5, 5),
        Rows =
        {
          new TableRow(new Label { Text = "Source fonts (check rows to select styles):" }),
          new TableRow(new Scrollable { Content = m_groupStack }) { ScaleHeight = true },
          new TableRow(new StackLayout
          {
            Orientation = Orientation.Horizontal,
            Spacing = 5,
            Items = { checkAllButton, checkNoneButton }
          }),
          new TableRow(new Label { Text = "Replacement font:" }),
          new TableRow(new StackLayout
          {
            Orientation = Orientation.Horizontal,
            Spacing = 5,
            VerticalContentAlignment = VerticalAlignment.Center,
            Items = { new StackLayoutItem(m_quartetDropDown, true), m_boldBtn, m_italicBtn, m_underlineBtn }
          }),
          new TableRow(new StackLayout
          {
            Orientation = Orientation.Horizontal,
            Spacing = 5,
            HorizontalContentAlignment = HorizontalAlignment.Right,
            Items = { null, applyButton, closeButton }
          })
        }
      };

      Content = layout;
      this.UseRhinoStyle();
    }

    // Build one checkbox row per distinct source font (name + style). Keeps
    // the shared DimensionStyle objects alongside so Apply can mutate them.
    void BuildGroupRows(bool seedReplacementPicker)
    {
      // Both the visible controls and the row list are cleared so they stay one-to-one.
      // CheckedStyleIds reads m_groupRows, and a stale row would apply fonts to styles no longer
      // shown.
      m_groupStack.Items.Clear();
      m_groupRows.Clear();

      // Styles are sorted by name before grouping. GroupBy keeps that order inside each group, so
      // each member list and each group's first style follow name order. Groups are then sorted by
      // display name. The key is the whole FontKey tuple, so Arial Bold and plain Arial form
      // separate rows.
      var groups = m_doc.DimStyles
        .Where(s => !s.IsDeleted && !s.IsChild)
        .OrderBy(s => s.Name)
        .ToList()
        .GroupBy(s => FontKey(s.Font))
        .OrderBy(g => g.Key.displayName)
        .ToList();

      foreach (var g in groups)
      {
        var styles = g.ToList();
        // All styles in a group share one key, so the first style's font stands for the group. A
        // null font gives the "(no font)" group, which is never marked missing.
        var sample = styles[0].Font;
        var missing = sample is not null && !sample.IsInstalled;

        var check = new CheckBox
        {
          Text = $"{g.Key.displayName}{(missing ? " (missing)" : string.Empty)}  ({styles.Count})",
          Checked = false
        };
        if (missing)
          check.TextColor = Colors.Red;

        // Every row starts unticked, including after a rebuild, so the user must re-tick rows
        // after each Apply.
        m_groupRows.Add(new FontGroupRow { Check = check, Styles = styles });

        var memberLabel = new Label
        {
          Text = string.Join(", ", styles.Select(s => s.Name)),
          Wrap = WrapMode.Word,
          TextColor = SystemColors.DisabledText
        };

        var memberPanel = new Panel
        {
          Padding = new Padding(22, 0, 0, 4),
          Content = memberLabel
        };

        m_groupStack.Items.Add(check);
        m_groupStack.Items.Add(memberPanel);
      }

      // Seed the replacement picker from the first group that has a
      // source font. First-run only; re-Build on Apply must not
      // clobber a user's replacement selection.
      if (seedReplacementPicker)
      {
        // Groups are ordered by display name, so the seed is the font of the alphabetically first
        // group that has one. The "(no font)" group is skipped here.
        var firstFont = groups
          .Select(g => g.First().Font)
          .FirstOrDefault(f => f is not null);

        // Fall back to Rhino's default annotation font when no group has a
        // source font, so the picker still has something sensible.
        firstFont ??= Functions.DefaultRhinoFont;

        // Functions.DefaultRhinoFont may itself be null. In that case the picker is left
        // unselected and ReplacementFont stays null.
        if (firstFont is not null)
        {
          m_quartetDropDown.SelectedKey = firstFont.QuartetName;
          m_boldBtn.Checked = firstFont.Bold;
          m_italicBtn.Checked = firstFont.Italic;
          m_underlineBtn.Checked = firstFont.Underlined;
        }
      }
    }

    void DoApply()
    {
      var newFont = ReplacementFont;
      var checkedIds = CheckedStyleIds;

      // A missing replacement font or no ticked rows only logs a message. The rows are not rebuilt
      // and the count is unchanged.
      if (newFont is null || checkedIds.Count == 0)
      {
        RhinoApp.WriteLine("Nothing to do.");
        return;
      }

      var updated = 0;
      foreach (var id in checkedIds)
      {
        // Each style is looked up fresh by Id. A style that can no longer be found is skipped and
        // is not counted.
        var ds = m_doc.DimStyles.FindId(id);
        if (ds is null)
          continue;

        // The new font is assigned to the fetched style, then written back through Modify. Only
        // styles for which Modify returns true are counted.
        ds.Font = newFont;
        if (m_doc.DimStyles.Modify(ds, ds.Id, true))
          updated++;
      }

      // The count accumulates across Apply clicks because the command's result depends on the
      // total.
      TotalUpdated += updated;
      RhinoApp.WriteLine($"Set font on {updated} annotation style(s).");

      m_doc.Views.Redraw();

      // Rebuild rows: a replacement with a different quartet name changes
      // group membership, which is how categories grow (e.g. pulling a
      // rogue-styles style into "Carlito").
      BuildGroupRows(seedReplacementPicker: false);
    }

    // Disable Bold/Italic when the selected quartet lacks the corresponding
    // variant, so they can't be toggled on against a missing Installed Font.
    void UpdateBoldItalicEnabled()
    {
      // The quartet is matched by exact ordinal name. With no match, both buttons stay enabled.
      var name = m_quartetDropDown.SelectedKey;
      var quartet = Functions.FontQuartets
        .SingleOrDefault(x => string.CompareOrdinal(x.QuartetName, name) == 0);

      // For example, a quartet with regular and italic faces but no bold face disables Bold and
      // leaves Italic enabled.
      m_boldBtn.Enabled = quartet is null || (quartet.HasBoldFont && quartet.HasRegularFont);
      m_italicBtn.Enabled = quartet is null || (quartet.HasItalicFont && quartet.HasRegularFont);
    }

    /// <summary>
    /// Builds the grouping key. For example, a bold italic Arial font gives ("Arial Bold Italic",
    /// "Arial", true, true, false). A null font gives a fixed "(no font)" key, so styles without a
    /// font form one group.
    /// </summary>
    static (string displayName, string familyName, bool bold, bool italic, bool underlined) FontKey(Font f)
    {
      if (f is null)
        return ("(no font)", string.Empty, false, false, false);

      var display = new System.Text.StringBuilder(f.QuartetName);
      if (f.Bold) display.Append(" Bold");
      if (f.Italic) display.Append(" Italic");
      if (f.Underlined) display.Append(" Underlined");
      return (display.ToString(), f.QuartetName, f.Bold, f.Italic, f.Underlined);
    }

    /// <summary>
    /// Links a row's checkbox to the styles it covers, so CheckedStyleIds can map ticks to style
    /// Ids.
    /// </summary>
    class FontGroupRow
    {
      public CheckBox Check;
      public List<DimensionStyle> Styles;
    }
  }
}
