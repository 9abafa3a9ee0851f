// Stand-in for the view model of the host's custom linetype dialog: the linetype being edited and the callback told of each change.
using System;
using Rhino.DocObjects;

namespace Rhino.UI.Forms
{
  public class LinetypeDialogCustomViewModel : ViewModel
  {
    Linetype m_linetype;

    public LinetypeDialogCustomViewModel(RhinoDoc doc, Linetype linetype)
    {
      Document = doc;
      m_linetype = linetype ?? new Linetype { Name = doc?.Linetypes.GetUnusedLinetypeName() };
    }

    public RhinoDoc Document { get; }
    public Linetype Linetype => m_linetype;
    /// <summary>Called with the linetype each time the dialog changes it.</summary>
    public Action<Linetype> OnLinetypeChanged { get; set; }

    /// <summary>The pattern as comma-separated lengths, gaps negative; a text that does not parse leaves the pattern.</summary>
    public string PatternString
    {
      get => m_linetype.PatternString(true);
      set
      {
        var lengths = new System.Collections.Generic.List<double>();
        foreach (var item in (value ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
        {
          if (!double.TryParse(item.Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var length)) return;
          lengths.Add(length);
        }
        if (lengths.Count == 0) return;
        m_linetype.SetSegments(lengths);
        Changed();
      }
    }

    public double Width
    {
      get => m_linetype.Width;
      set { if (value < 0 || value == m_linetype.Width) return; m_linetype.Width = value; Changed(); }
    }

    void Changed()
    {
      RaisePropertyChanged(nameof(PatternString));
      RaisePropertyChanged(nameof(Width));
      OnLinetypeChanged?.Invoke(m_linetype);
    }
  }
}
