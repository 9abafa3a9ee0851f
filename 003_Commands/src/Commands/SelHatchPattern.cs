/*
 * Selects hatch objects whose pattern name matches a list of names, where the list comes from
 * checked rows in a dialog, from picked hatches, or from typed comma-separated names that may use
 * * and ? wildcards. RunCommand sends scripted runs straight to the command-line prompt.
 * Interactive runs use that prompt only when hatches are already selected, and otherwise show the
 * dialog. Each path refills m_pattern_names, and SelFilter then tests each object against that
 * list. The dialog's search text lives in FilterText and is cleared once the dialog closes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using Eto.Forms;

namespace Commands.Commands
{
  public class SelHatchPattern : SelCommand
  {
    /// <summary>
    /// Set by the constructor, so it holds the most recently constructed command object.
    /// </summary>
    public static SelHatchPattern Instance { get; private set; }

    public SelHatchPattern() => Instance = this;

    public override string EnglishName => LOC.COMMANDNAME(nameof(SelHatchPattern));

    /// <summary>
    /// Bound two-way to the dialog's search box, so writes through SetFilterText re-filter the
    /// grid.
    /// </summary>
    private string FilterText { get; set; } = string.Empty;

    /// <summary>
    /// Pattern names that SelFilter matches against. An empty list makes SelFilter reject every
    /// object.
    /// </summary>
    List<string> m_pattern_names = new List<string>();
    HatchGridView m_hatch_grid;

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (mode == RunMode.Scripted)
        return Scripted(doc);

      return Interactive(doc);
    }

    Result Interactive(RhinoDoc doc)
    {
      try
      {
        // A document with no hatch objects ends the command here with a message, before any prompt
        // or dialog.
        var no_hatches = doc.Objects.All(c => c.ObjectType != ObjectType.Hatch);
        if (no_hatches)
        {
          RhinoApp.WriteLine(Localization.LocalizeString("No hatches were found in the document", 2968));
          return Result.Cancel;
        }

        // Hatches that are already selected skip the dialog, because Scripted's GetObject enables
        // pre-selection and so can take them directly.
        var any_preselected_hatches = doc.Objects.GetSelectedObjects(false, false).Where(c => c.ObjectType == ObjectType.Hatch).Any();

        return any_preselected_hatches ? Scripted(doc) : ShowHatchSelectionDialog(doc);
      }
      catch
      {
        // Any exception from either path is reported as a failure rather than propagated.
        return Result.Failure;
      }
    }

    private Result ShowHatchSelectionDialog(RhinoDoc doc)
    {
      // dialog
      var dialog = new CommandDialog()
      {
        Resizable = true,
        Title = Localization.LocalizeString("Hatch Patterns", 2969),
      };
      // OK starts disabled, and the pick callback calls SetOkButtonState after it marks rows.
      dialog.DefaultButton.Enabled = false;
      
      // create hatch grid view
      m_hatch_grid = new HatchGridView(doc);

      // filter text box
      var search_box = new SearchBox
      {
        Text = string.Empty,
        PlaceholderText = Localization.LocalizeString("Search pattern name", 2970),
      };
      // Every keystroke goes through SetFilterText, so the grid filters live while the user types.
      search_box.TextBinding.Bind(GetFilterText, SetFilterText);

      // select button
      var pnl = new Panel();
      var btn_select = new Button { Text = Localization.LocalizeString("Select...", 2971) };
      btn_select.Click += (sender, e) => pnl.PushPickButton((s, e2) =>
      {
        Btn_select_Click(doc);
        m_hatch_grid.SetOkButtonState();
      });

      // layout
      var layout = new RhinoTableLayout(RhinoLayout.PaddingType.Narrow, RhinoLayout.SpacingType.Narrow);
      var btn_layout = new TableLayout { Rows = { new TableRow(new TableCell(null, true), new TableCell(btn_select)) } };
      layout.Rows.Add(new TableRow(new TableCell(search_box, true)));
      layout.Rows.Add(new TableRow(new TableCell(m_hatch_grid, true)) { ScaleHeight = true });
      layout.Rows.Add(new TableRow(btn_layout));
      pnl.Content = layout;
      dialog.Content = pnl;
      dialog.Size = new Eto.Drawing.Size(350, 500);

      // show dlg
      var result = dialog.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
      // The search text is not kept, so the next dialog opens unfiltered.
      FilterText = string.Empty;

      if (result != Result.Success)
        return Result.Cancel;

      // add to list
      m_pattern_names = m_hatch_grid.HatchCollection.Where(c => c.Checked == true).Select(c => c.HatchPattern.Name).ToList();
      // The grid's rows are discarded once the names have been read.
      m_hatch_grid.HatchCollection = new FilterCollection<HatchDescription>();
      return result;
    }
    private string GetFilterText()
    {
      return FilterText;
    }

    private void SetFilterText(string value)
    {
      FilterText = value;
      FilterHatches();
    }

    private void FilterHatches()
    {
      try
      {
        // Both sides are lowercased with the current culture for a case-insensitive substring
        // test, e.g. typing "gri" keeps a row named "Grid".
        var lower_case_filter_text = this.FilterText.ToLower(System.Globalization.CultureInfo.CurrentCulture);
        m_hatch_grid.HatchCollection.Filter = (filter) => 
        filter?.HatchPattern.Name.ToLower(System.Globalization.CultureInfo.CurrentCulture).Contains(lower_case_filter_text) ?? false;
      }
      catch
      {
        // If building the filter fails, the grid is given an empty collection, and the refresh
        // below still runs.
        m_hatch_grid.HatchCollection = new FilterCollection<HatchDescription>();
      }
      m_hatch_grid.HatchCollection.Refresh();
    }

    void Btn_select_Click(RhinoDoc doc)
    {
      // Clears the document selection so the pick starts empty. The same clear at the end keeps
      // picked hatches from staying selected.
      doc.Objects.UnselectAll(true);
      doc.Views.Redraw();

      GetObject go = new GetObject();
      go.GeometryFilter = ObjectType.Hatch;
      go.EnablePreSelect(true, true);
      go.EnablePostSelect(true);
      go.SetCommandPrompt(Localization.LocalizeString("Select hatch pattern", 2972));
      go.AcceptString(true);
      go.EnableUnselectObjectsOnExit(false);

      // At least one object, with no upper limit.
      go.GetMultiple(1, 0);

      // A typed string or a cancel leaves the grid's check marks unchanged.
      if (go.Result() != Rhino.Input.GetResult.Object)
        return;

      foreach (var objref in go.Objects())
      {
        var rhino_object = objref.Object();
        if (rhino_object is HatchObject ho)
        {
          // Each picked hatch is matched to its grid row by pattern index. A hatch whose pattern
          // has no row is skipped, and several hatches with the same pattern check the same row
          // again.
          var hd = m_hatch_grid.HatchCollection.FirstOrDefault(c => c.HatchPattern.Index == ho.HatchGeometry.PatternIndex);
          if (hd != null)
          {
            var index = m_hatch_grid.HatchCollection.IndexOf(hd);
            var result = m_hatch_grid.HatchCollection.ElementAtOrDefault(index);

            if (result != null)
            {
              // Only the changed row is reloaded instead of the whole grid.
              m_hatch_grid.HatchCollection[index].Checked = true;
              m_hatch_grid.ReloadData(index);
            }
          }
        }
      }
      m_hatch_grid.UnselectAll();
      m_hatch_grid.Focus();
      doc.Objects.UnselectAll(true);
    }

    Result Scripted(RhinoDoc doc)
    {
      GetObject go = new GetObject();
      go.GeometryFilter = ObjectType.Hatch;
      go.EnablePreSelect(true, true);
      go.EnablePostSelect(true);
      go.SetCommandPrompt(Localization.LocalizeString("Select objects with hatch pattern, or type hatch pattern name", 2973));
      go.AcceptString(true);
      go.EnableUnselectObjectsOnExit(false);

      go.GetMultiple(1, 0);

      // Any result other than picked objects or a typed string cancels and keeps the previous
      // m_pattern_names.
      if (go.Result() != Rhino.Input.GetResult.Object && go.Result() != Rhino.Input.GetResult.String)
        return Result.Cancel;

      if (go.Result() == Rhino.Input.GetResult.Object)
      {
        // Picked hatches replace the old list. Hatches whose pattern is missing or deleted add
        // nothing.
        m_pattern_names = new List<string>();
        foreach (var objref in go.Objects())
        {
          var rhino_object = objref.Object();
          if (rhino_object is HatchObject hatch_object)
          {
            var pattern_index = hatch_object.HatchGeometry.PatternIndex;
            var hatch_pattern = doc.HatchPatterns.FindIndex(pattern_index);
            if (hatch_pattern != null && !hatch_pattern.IsDeleted)
            {
              m_pattern_names.Add(hatch_pattern.Name.ToLowerInvariant());
              // Select with on=false deselects the picked hatch once its pattern name has been
              // recorded.
              objref.Object().Select(false, true);
            }
          }
        }
      }

      if (go.Result() == Rhino.Input.GetResult.String)
      {
        // The typed text is lowercased before splitting, e.g. "Grid, Hatch*,," becomes ["grid",
        // "hatch*"].
        SplitAndTrimPatternNames(go.StringResult().ToLowerInvariant());
      }

      return Result.Success;
    }

    private void SplitAndTrimPatternNames(string input)
    {
      // The list is replaced, not appended to, so empty input leaves it empty and nothing matches.
      m_pattern_names = new List<string>();

      if (string.IsNullOrEmpty(input))
        return;

      foreach (var s in input.Split(','))
      {
        string pattern_name = s.Trim();
        if (!string.IsNullOrEmpty(pattern_name))
        {
          m_pattern_names.Add(pattern_name);
        }
      }
    }

    protected override bool SelFilter(RhinoObject rhObj)
    {
      try
      {
        if (null == m_pattern_names || 0 == m_pattern_names.Count)
          return false;

        if (rhObj.ObjectType != ObjectType.Hatch)
          return false;

        var h = rhObj as HatchObject;
        if (null == h)
          return false;

        var pattern_index = h.HatchGeometry.PatternIndex;
        var hatch_pattern = rhObj.Document.HatchPatterns.FindIndex(pattern_index);
        // A hatch whose pattern is missing or unnamed never matches.
        if (null == hatch_pattern || string.IsNullOrEmpty(hatch_pattern.Name))
          return false;

        var found_name = hatch_pattern.Name.ToLowerInvariant();
        foreach (var name in m_pattern_names)
        {
          // Each name becomes an anchored regex: the escaped \* turns into .* and the escaped \?
          // into ".". For example, "hatch*" becomes "^hatch.*$", which matches "hatch1" but not
          // "myhatch".
          var pattern = "^" + Regex.Escape(name.ToLowerInvariant()).Replace(@"\*", ".*").Replace(@"\?", ".") + "$";
          if (Regex.IsMatch(found_name, pattern))
            return true;
        }

        return false;
      }
      catch
      {
        // Any exception counts as no match, so one bad object does not stop the selection.
        return false;
      }
    }
  }
}
