// Stand-in for the host's section style import dialog: picks a model file and lists its section styles; accepting it
// makes the pending changes (a style whose name the document holds replaces it, the others are added). The stand-in
// has no reader for the model-file format, so a picked file holds no section styles.
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino.DocObjects;

namespace Rhino.UI.DialogPanels
{
  public class SectionStylesImportDialog : Forms.CommandDialog
  {
    public enum SectionStyleImportAction { AddNew, Replace, Skip }
    public enum HatchImportAction { AddNew, Replace, Skip }

    /// <summary>A section style to import and what becomes of it.</summary>
    public class SectionStyleImportItem
    {
      public SectionStyle Style { get; set; }
      public string Name => Style?.Name;
      /// <summary>The name of the hatch pattern the style uses in its file.</summary>
      public string HatchName { get; set; }
      public SectionStyleImportAction Action { get; set; }
      /// <summary>The index of the document's style it replaces (-1 for none).</summary>
      public int ExistingIndex { get; set; } = -1;
    }

    /// <summary>A hatch pattern the imported styles bring along and what becomes of it.</summary>
    public class HatchImportItem
    {
      public HatchPattern Pattern { get; set; }
      public string Name { get; set; }
      public HatchImportAction Action { get; set; }
      public int ExistingIndex { get; set; } = -1;
      /// <summary>The index the pattern got in the document once applied (-1 for none).</summary>
      public int AppliedIndex { get; set; } = -1;
    }

    readonly List<SectionStyle> m_styles = new List<SectionStyle>();

    public SectionStylesImportDialog(RhinoDoc doc)
    {
      Document = doc;
      Title = Localization.LocalizeString("Import Section Styles", 3114);
      var file_dialog = new Rhino.UI.OpenFileDialog { Title = Title, Filter = Localization.LocalizeString("Model files", 0) + " (*.3dm)|*.3dm" };
      if (file_dialog.ShowOpenDialog())
        FileName = file_dialog.FileName;
      var list = new ListBox { DataStore = m_styles.Select(s => s.Name).ToList(), Height = 200 };
      Content = list;
      Closed += (s, e) =>
      {
        if (Result != Commands.Result.Success) return;
        PendingSectionStyleChanges = m_styles.Select(style =>
        {
          var existing = doc?.SectionStyles.FindName(style.Name);
          return new SectionStyleImportItem
          {
            Style = style,
            Action = existing == null ? SectionStyleImportAction.AddNew : SectionStyleImportAction.Replace,
            ExistingIndex = existing?.Index ?? -1
          };
        }).ToList();
        PendingHatchChanges = new List<HatchImportItem>();
      };
    }

    public RhinoDoc Document { get; }
    public string FileName { get; }
    /// <summary>The section styles of the picked file.</summary>
    public IEnumerable<SectionStyle> SectionStyles => m_styles;
    /// <summary>The styles to import once the dialog is accepted (null until then).</summary>
    public List<SectionStyleImportItem> PendingSectionStyleChanges { get; private set; }
    /// <summary>The hatch patterns to import with them once the dialog is accepted (null until then).</summary>
    public List<HatchImportItem> PendingHatchChanges { get; private set; }
  }
}
