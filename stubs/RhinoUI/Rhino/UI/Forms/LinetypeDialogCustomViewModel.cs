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

    /// <summary>Edits the custom linetype of the objects: it starts from the first object's custom linetype (else
    /// its linetype) and each change is set on every object; CancelButton puts their attributes back.</summary>
    public LinetypeDialogCustomViewModel(RhinoDoc doc, RhinoObject[] objects)
    {
      Document = doc;
      m_objects = objects ?? new RhinoObject[0];
      m_original = System.Array.ConvertAll(m_objects, o => o.Attributes.Duplicate());
      var first = m_objects.Length > 0 ? m_objects[0] : null;
      m_linetype = first?.Attributes.GetCustomLinetype()
        ?? (first == null ? null : doc?.Linetypes.FindIndex(first.Attributes.LinetypeIndex)?.Duplicate())
        ?? new Linetype { Name = doc?.Linetypes.GetUnusedLinetypeName() };
      OnLinetypeChanged = linetype =>
      {
        foreach (var obj in m_objects)
        {
          obj.Attributes.SetCustomLinetype(linetype);
          obj.CommitChanges();
        }
      };
    }

    readonly RhinoObject[] m_objects = new RhinoObject[0];
    readonly ObjectAttributes[] m_original = new ObjectAttributes[0];

    /// <summary>Puts the objects' attributes back as they were before the dialog.</summary>
    public void CancelButton()
    {
      for (int i = 0; i < m_objects.Length; i++)
        Document?.Objects.ModifyAttributes(m_objects[i], m_original[i], true);
    }

    public string Name
    {
      get => m_linetype.Name;
      set { if (string.IsNullOrEmpty(value) || value == m_linetype.Name) return; m_linetype.Name = value; Changed(); }
    }

    static readonly UnitSystem[] s_width_units = { UnitSystem.None, UnitSystem.Unset, UnitSystem.Millimeters, UnitSystem.Meters, UnitSystem.Inches, UnitSystem.Feet };
    /// <summary>0 pixels, 1 document length, 2 millimeters, 3 meters, 4 inches, 5 feet.</summary>
    public int SelectedWidthUnitIndex
    {
      get => System.Math.Max(0, System.Array.IndexOf(s_width_units, m_linetype.WidthUnits));
      set { if (value < 0 || value >= s_width_units.Length) return; m_linetype.WidthUnits = s_width_units[value]; Changed(); }
    }
    static readonly LineCapStyle[] s_caps = { LineCapStyle.Round, LineCapStyle.Flat, LineCapStyle.Square };
    public int SelectedCapStyleIndex
    {
      get => System.Math.Max(0, System.Array.IndexOf(s_caps, m_linetype.LineCapStyle));
      set { if (value < 0 || value >= s_caps.Length) return; m_linetype.LineCapStyle = s_caps[value]; Changed(); }
    }
    static readonly LineJoinStyle[] s_joins = { LineJoinStyle.Round, LineJoinStyle.Miter, LineJoinStyle.Bevel };
    public int SelectedJoinStyleIndex
    {
      get => System.Math.Max(0, System.Array.IndexOf(s_joins, m_linetype.LineJoinStyle));
      set { if (value < 0 || value >= s_joins.Length) return; m_linetype.LineJoinStyle = s_joins[value]; Changed(); }
    }

    double m_taper_position = 0.5, m_taper_width, m_taper_end_width;
    /// <summary>The taper: from the width at the start to TaperWidth at TaperPosition (0..1 along the curve) to TaperEndWidth.</summary>
    public bool TaperEnabled
    {
      get => m_linetype.GetTaperPoints().Length > 0;
      set { if (value == TaperEnabled) return; if (value) ApplyTaper(); else m_linetype.RemoveTaper(); Changed(); }
    }
    public double TaperPosition { get => m_taper_position; set { if (value == m_taper_position) return; m_taper_position = value; if (TaperEnabled) { ApplyTaper(); Changed(); } } }
    public double TaperWidth { get => m_taper_width; set { if (value == m_taper_width) return; m_taper_width = value; if (TaperEnabled) { ApplyTaper(); Changed(); } } }
    public double TaperEndWidth { get => m_taper_end_width; set { if (value == m_taper_end_width) return; m_taper_end_width = value; if (TaperEnabled) { ApplyTaper(); Changed(); } } }
    void ApplyTaper()
    {
      if (!m_linetype.SetTaper(m_linetype.Width, new Geometry.Point2d(m_taper_position, m_taper_width), m_taper_end_width))
        m_linetype.SetTaper(m_linetype.Width, m_taper_end_width);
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
