// Stand-in for the host's grid of a document's hatch patterns, each with a check box (no pattern previews are drawn).
using System.Linq;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class HatchGridView : GridView
  {
    FilterCollection<HatchDescription> m_hatches;

    /// <summary>The document's hatch patterns that are not deleted, by name.</summary>
    public HatchGridView(RhinoDoc doc)
    {
      ShowHeader = false;
      Columns.Add(new GridColumn { DataCell = new CheckBoxCell { Binding = Binding.Property((HatchDescription h) => h.Checked) }, Editable = true });
      Columns.Add(new GridColumn { DataCell = new TextBoxCell { Binding = Binding.Property((HatchDescription h) => h.Name) }, Editable = false });
      HatchCollection = new FilterCollection<HatchDescription>(doc.HatchPatterns.Where(p => p != null && !p.IsDeleted).OrderBy(p => p.Name).Select(p => new HatchDescription(p)));
    }

    public FilterCollection<HatchDescription> HatchCollection
    {
      get => m_hatches;
      set
      {
        if (m_hatches != null)
          foreach (var h in m_hatches) h.PropertyChanged -= OnCheckedChanged;
        m_hatches = value ?? new FilterCollection<HatchDescription>();
        foreach (var h in m_hatches) h.PropertyChanged += OnCheckedChanged;
        DataStore = m_hatches;
      }
    }

    void OnCheckedChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e) { SetOkButtonState(); }

    /// <summary>The OK button of the dialog holding the grid is enabled while a pattern is checked.</summary>
    public void SetOkButtonState()
    {
      Control window = this;
      while (window != null && !(window is Window))
        window = window.Parent;
      if (window is Dialog dialog && dialog.DefaultButton != null)
        dialog.DefaultButton.Enabled = m_hatches.Any(h => h.Checked == true);
    }
  }
}
