using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.UI.DocumentProperties
{
  /// <summary>
  /// Picks hatch patterns from a grid: the document's patterns, or the pattern library (the
  /// patterns every document starts with). Picking in the document's grid is reported at once
  /// through OnHatchItemSelected; Import adds the patterns of a pattern file to the document.
  /// </summary>
  class HatchGridPopupDialog : Rhino.UI.Forms.CommandDialog
  {
    readonly RhinoDoc m_doc;
    readonly bool m_document_patterns;
    readonly HatchGrid m_grid;

    public HatchGridPopupDialog(HatchItem selectedItem, RhinoDoc doc, bool documentPatterns, bool multiSelect)
    {
      m_doc = doc;
      m_document_patterns = documentPatterns;
      Title = documentPatterns
        ? Localization.LocalizeString("Hatch Patterns", 3063)
        : Localization.LocalizeString("Hatch Pattern Library", 3064);
      m_grid = new HatchGrid(LoadItems(), doc?.RuntimeSerialNumber ?? 0, selectedItem?.HatchPattern)
      {
        AllowMultiSelection = multiSelect,
        MinimumSize = new Size(300, 300)
      };
      m_grid.OnPatternsSelected += (_, patterns) =>
      {
        SelectedHatchItems = m_grid.HatchItems.OfType<HatchItem>()
          .Where(item => patterns.Contains(item.HatchPattern)).ToList();
        if (SelectedHatchItems.Count > 0)
          OnHatchItemSelected?.Invoke(this, SelectedHatchItems.Last());
      };

      var import_button = new Button { Text = Localization.LocalizeString("Import...", 3065), Visible = documentPatterns };
      import_button.Click += (_, _) => ImportPatterns();
      Content = new StackLayout
      {
        Padding = new Padding(8),
        Spacing = 8,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Items = { new StackLayoutItem(m_grid, true), import_button }
      };
    }

    /// <summary>The items picked in the grid, in the order of the grid.</summary>
    public List<HatchItem> SelectedHatchItems { get; private set; } = new List<HatchItem>();

    public event EventHandler<HatchItem> OnHatchItemSelected;
    public event EventHandler OnHatchesImported;

    List<object> LoadItems()
    {
      IEnumerable<HatchPattern> patterns = m_document_patterns
        ? m_doc?.HatchPatterns.Where(p => !p.IsDeleted && !p.IsReference) ?? Enumerable.Empty<HatchPattern>()
        : new[]
        {
          HatchPattern.Defaults.Solid, HatchPattern.Defaults.Hatch1, HatchPattern.Defaults.Hatch2, HatchPattern.Defaults.Hatch3,
          HatchPattern.Defaults.HatchDash, HatchPattern.Defaults.Dash, HatchPattern.Defaults.Grid, HatchPattern.Defaults.Grid60,
          HatchPattern.Defaults.Plus, HatchPattern.Defaults.Squares
        };
      return patterns.Select(p => (object)new HatchItem { Name = p.Name, HatchPattern = p, HatchIndex = p.Index, GeneratePreview = true }).ToList();
    }

    void ImportPatterns()
    {
      var dialog = new Rhino.UI.OpenFileDialog { Filter = Localization.LocalizeString("Hatch pattern files", 3066) + " (*.pat)|*.pat" };
      if (m_doc == null || !dialog.ShowOpenDialog())
        return;
      // Patterns whose names the document already holds are left as they are.
      var added = HatchPattern.ReadFromFile(dialog.FileName, true)
        .Where(p => m_doc.HatchPatterns.FindName(p.Name) == null)
        .Count(p => m_doc.HatchPatterns.Add(p) >= 0);
      if (added == 0)
        return;
      m_grid.HatchItems = LoadItems();
      OnHatchesImported?.Invoke(this, EventArgs.Empty);
    }
  }
}
