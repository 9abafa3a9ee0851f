// Stand-in for the host's annotation base (text, dimensions, leaders): a plane, text and a style whose
// overridden fields are kept in a child style of the parent style.
using System;
using System.Collections.Generic;
using System.Text;
using Rhino.DocObjects;

namespace Rhino.Geometry
{
  [Serializable]
  public abstract class AnnotationBase : GeometryBase
  {
    DimensionStyle m_override;
    Plane m_plane = Plane.WorldXY;

    protected AnnotationBase() { }

    public override ObjectType ObjectType => ObjectType.Annotation;
    public abstract AnnotationType AnnotationType { get; }
    public Plane Plane { get { return m_plane; } set { m_plane = value; } }

    public Guid DimensionStyleId { get; set; }
    /// <summary>The style the annotation follows: the active document's style with the id, else that document's current style.</summary>
    public DimensionStyle ParentDimensionStyle
    {
      get
      {
        var doc = RhinoDoc.ActiveDoc;
        return doc?.DimStyles.FindId(DimensionStyleId) ?? doc?.DimStyles.Current ?? new DimensionStyle { Name = "Default" };
      }
      set { if (value != null) DimensionStyleId = value.Id; }
    }
    /// <summary>The style in effect: the override style when fields are overridden, else the parent.</summary>
    public DimensionStyle DimensionStyle => GetDimensionStyle(ParentDimensionStyle);
    public DimensionStyle GetDimensionStyle(DimensionStyle parentDimStyle)
    {
      if (m_override == null || parentDimStyle == null) return parentDimStyle;
      var eff = parentDimStyle.Duplicate();
      foreach (DimensionStyle.Field f in Enum.GetValues(typeof(DimensionStyle.Field)))
        if (m_override.IsFieldOverriden(f)) eff.CopyField(m_override, f);
      return eff;
    }
    public bool SetOverrideDimStyle(DimensionStyle OverrideStyle)
    {
      if (OverrideStyle == null) { m_override = null; return true; }
      m_override = OverrideStyle.Duplicate();
      if (m_override.ParentId == Guid.Empty) m_override.ParentId = DimensionStyleId == Guid.Empty ? Guid.NewGuid() : DimensionStyleId;
      // fields that differ from the parent style count as overridden too
      m_override.MarkDifferencesFrom(ParentDimensionStyle);
      return true;
    }
    public bool HasPropertyOverrides => m_override != null && m_override.HasFieldOverrides;
    public bool IsPropertyOverridden(DimensionStyle.Field field) { return m_override != null && m_override.IsFieldOverriden(field); }
    public void ClearPropertyOverride(DimensionStyle.Field field) { m_override?.ClearFieldOverride(field); }
    public void ClearPropertyOverrides() { m_override = null; }
    internal DimensionStyle Override()
    {
      if (m_override == null) { m_override = ParentDimensionStyle.Duplicate(); m_override.ClearAllFieldOverrides(); m_override.ParentId = DimensionStyleId == Guid.Empty ? Guid.NewGuid() : DimensionStyleId; }
      return m_override;
    }

    public double TextHeight { get { return DimensionStyle.TextHeight; } set { Override().TextHeight = value; } }
    public double LineSpaceScale { get { return DimensionStyle.LineSpaceScale; } set { Override().LineSpaceScale = value; } }
    public double DimensionScale { get { return DimensionStyle.DimensionScale; } set { Override().DimensionScale = value; } }
    public Font Font { get { return DimensionStyle.Font; } set { Override().Font = value; } }
    public bool MaskEnabled { get { return DimensionStyle.DrawTextMask; } set { Override().DrawTextMask = value; } }
    public System.Drawing.Color MaskColor { get { return DimensionStyle.MaskColor; } set { Override().MaskColor = value; } }
    public DimensionStyle.MaskType MaskColorSource { get { return DimensionStyle.MaskColorSource; } set { Override().MaskColorSource = value; } }
    public double MaskOffset { get { return DimensionStyle.MaskOffset; } set { Override().MaskOffset = value; } }
    public DimensionStyle.MaskFrame MaskFrame { get { return DimensionStyle.MaskFrameType; } set { Override().MaskFrameType = value; } }
    public bool DrawForward { get { return DimensionStyle.DrawForward; } set { Override().DrawForward = value; } }
    public TextOrientation TextOrientation { get { return DimensionStyle.TextOrientation; } set { Override().TextOrientation = value; } }

    string m_text = string.Empty;
    public string PlainText { get { return m_text; } set { m_text = value ?? string.Empty; } }
    public string PlainTextWithFields => m_text;
    /// <summary>The text in runs: one run per line in the annotation's font, with a paragraph run between lines.</summary>
    public DocObjects.TextRun[] GetTextRuns()
    {
      if (string.IsNullOrEmpty(m_text)) return new DocObjects.TextRun[0];
      var runs = new List<DocObjects.TextRun>();
      var lines = m_text.Replace("\r\n", "\n").Split('\n');
      for (int i = 0; i < lines.Length; i++)
      {
        if (i > 0) runs.Add(new DocObjects.TextRun(string.Empty, Font) { RunType = DocObjects.TextRunType.Paragraph });
        if (lines[i].Length > 0) runs.Add(new DocObjects.TextRun(lines[i], Font));
      }
      return runs.ToArray();
    }
    /// <summary>The plain text, with the map of its text runs (as GetTextRuns gives them) as triples: run index, start in the plain text, run length.</summary>
    public string GetPlainTextWithRunMap(ref int[] map)
    {
      var list = new List<int>();
      var lines = m_text.Split('\n');
      int run = 0, pos = 0;
      for (int i = 0; i < lines.Length; i++)
      {
        if (i > 0) run++;
        int len = (i < lines.Length - 1 && lines[i].EndsWith("\r", StringComparison.Ordinal)) ? lines[i].Length - 1 : lines[i].Length;
        if (len > 0) { list.Add(run); list.Add(pos); list.Add(len); run++; }
        pos += lines[i].Length + 1;
      }
      map = list.ToArray();
      return PlainTextWithFields;
    }
    /// <summary>Replaces the text from a position in one run through a position in another (both included) with the string.</summary>
    public bool RunReplace(string replaceString, int startRunIndex, int startRunPosition, int endRunIndex, int endRunPosition)
    {
      int[] map = null;
      GetPlainTextWithRunMap(ref map);
      int start = -1, end = -1;
      for (int i = 0; i + 2 < map.Length; i += 3)
      {
        if (map[i] == startRunIndex && startRunPosition >= 0 && startRunPosition < map[i + 2]) start = map[i + 1] + startRunPosition;
        if (map[i] == endRunIndex && endRunPosition >= 0 && endRunPosition < map[i + 2]) end = map[i + 1] + endRunPosition;
      }
      if (start < 0 || end < start) return false;
      m_text = m_text.Substring(0, start) + (replaceString ?? string.Empty) + m_text.Substring(end + 1);
      return true;
    }
    /// <summary>Sets the text from runs: string and field runs give their text, new lines and paragraphs a line break, tabs a tab; list markup gives no text.</summary>
    public void SetTextRuns(System.Collections.Generic.IEnumerable<DocObjects.TextRun> runs)
    {
      var sb = new StringBuilder();
      foreach (var run in runs ?? new DocObjects.TextRun[0])
      {
        if (run.RunType == DocObjects.TextRunType.NewLine || run.RunType == DocObjects.TextRunType.Paragraph) sb.Append('\n');
        else if (run.RunType == DocObjects.TextRunType.Tab) sb.Append('\t');
        else if (run.RunType == DocObjects.TextRunType.String || run.RunType == DocObjects.TextRunType.Field) sb.Append(run.Text);
      }
      m_text = sb.ToString();
    }
    /// <summary>The font of the first character: the annotation's font, as the text has one run.</summary>
    public Font FirstCharFont => Font;
    public string TextFormula { get; set; }
    /// <summary>The text as rich text. The stand-in keeps the text in one run in the annotation's font, so bold, italic
    /// and underline set or cleared for the whole text (before its first character) go to the font; a face name in
    /// the rich text is not taken up.</summary>
    public string RichText
    {
      get { return PlainTextToRtf(m_text); }
      set
      {
        m_text = RtfToPlainText(value);
        LeadingRtfFormat(value, out bool? bold, out bool? italic, out bool? underline, out _);
        SetFontFormat(bold, italic, underline);
      }
    }
    /// <summary>Makes the whole text bold, or not bold.</summary>
    public bool SetBold(bool set_on) { return SetFontFormat(set_on, null, null); }
    /// <summary>Gives the whole text the face, or (set_on false) the face of its dimension style.</summary>
    public bool SetFacename(bool set_on, string facename)
    {
      var family = set_on ? facename : ParentDimensionStyle?.Font?.FamilyName;
      if (string.IsNullOrEmpty(family)) return false;
      var f = Font;
      if (f.FamilyName != family) Font = new Font(family, f.Weight, f.Style, f.Underlined, f.Strikeout);
      return true;
    }
    bool SetFontFormat(bool? bold, bool? italic, bool? underline)
    {
      var f = Font;
      if (f == null) return false;
      bool b = bold ?? f.Bold, i = italic ?? f.Italic, u = underline ?? f.Underlined;
      if (b != f.Bold || i != f.Italic || u != f.Underlined)
        Font = new Font(f.FamilyName, b ? Font.FontWeight.Bold : Font.FontWeight.Normal, i ? Font.FontStyle.Italic : Font.FontStyle.Upright, u, f.Strikeout);
      return true;
    }
    /// <summary>The rich text with bold, italic, underline and the face set or cleared for the whole text (a cleared
    /// face is the default face).</summary>
    public static string FormatRtfString(string rtf_in, bool clear_bold, bool set_bold, bool clear_italic, bool set_italic, bool clear_underline, bool set_underline, bool clear_facename, bool set_facename, string facename)
    {
      LeadingRtfFormat(rtf_in, out bool? bold, out bool? italic, out bool? underline, out string face);
      if (clear_bold) bold = false; if (set_bold) bold = true;
      if (clear_italic) italic = false; if (set_italic) italic = true;
      if (clear_underline) underline = false; if (set_underline) underline = true;
      if (clear_facename) face = null; if (set_facename && !string.IsNullOrEmpty(facename)) face = facename;
      var rtf = PlainTextToRtf(RtfToPlainText(rtf_in));
      const string table = "{\\fonttbl{\\f0 Arial;}}\\f0 ";
      var flags = (bold == null ? "" : bold.Value ? "\\b " : "\\b0 ") + (italic == null ? "" : italic.Value ? "\\i " : "\\i0 ") + (underline == null ? "" : underline.Value ? "\\ul " : "\\ulnone ");
      return rtf.Replace(table, "{\\fonttbl{\\f0 " + (face ?? "Arial") + ";}}\\f0 " + flags);
    }
    /// <summary>The bold, italic and underline switches and the first font's face of rich text, as set before its first
    /// character (null where not set).</summary>
    static void LeadingRtfFormat(string rtf, out bool? bold, out bool? italic, out bool? underline, out string face)
    {
      bold = italic = underline = null; face = null;
      if (string.IsNullOrEmpty(rtf) || !rtf.StartsWith("{\\rtf", StringComparison.Ordinal)) return;
      int table = rtf.IndexOf("{\\f0 ", StringComparison.Ordinal);
      if (table >= 0) { int end = rtf.IndexOf(';', table); if (end > table) face = rtf.Substring(table + 5, end - table - 5); }
      int depth = 0;
      for (int i = 0; i < rtf.Length; i++)
      {
        char c = rtf[i];
        if (c == '{') { depth++; continue; }
        if (c == '}') { depth--; continue; }
        if (c != '\\') { if (depth == 1 && c != ' ' && c != '\r' && c != '\n') return; continue; }
        int j = i + 1;
        while (j < rtf.Length && char.IsLetter(rtf[j])) j++;
        if (j == i + 1) return;
        var word = rtf.Substring(i + 1, j - i - 1);
        int k = j;
        while (k < rtf.Length && (char.IsDigit(rtf[k]) || rtf[k] == '-')) k++;
        bool on = rtf.Substring(j, k - j) != "0";
        if (depth == 1)
        {
          if (word == "b") bold = on;
          else if (word == "i") italic = on;
          else if (word == "ul") underline = on;
          else if (word == "ulnone") underline = false;
          else if (word == "par" || word == "u") return;
        }
        i = k - 1;
      }
    }
    public bool TextIsWrapped { get; set; }
    public void SetRichText(string rtfText, DimensionStyle dimstyle) { RichText = rtfText; if (dimstyle != null && DimensionStyleId == Guid.Empty) DimensionStyleId = dimstyle.Id; }
    public double FormatWidth { get; set; }
    /// <summary>Lays the text out in lines of the format width. The stand-in keeps no text layout, and the text keeps its own paragraphs, as the host keeps its soft breaks out of the plain text.</summary>
    public void WrapText() { }
    public double TextRotationRadians { get; set; }
    /// <summary>The width of the laid-out text in model units: its longest line in the annotation's font at its text height and scale.</summary>
    public double TextModelWidth
    {
      get
      {
        double width = 0;
        foreach (var line in (m_text ?? string.Empty).Replace("\r\n", "\n").Split('\n'))
          width = Math.Max(width, TextOutlines.LineWidth(line, Font, TextHeight));
        return width * DimensionScale;
      }
    }

    /// <summary>The scale annotations are drawn at: the style's dimension scale (model space).</summary>
    public static double GetDimensionScale(RhinoDoc doc, DimensionStyle dimstyle, Display.RhinoViewport vport)
    {
      if (dimstyle == null) return 1.0;
      double s = dimstyle.DimensionScale;
      return s > 0 ? s : 1.0;
    }
    /// <summary>The transform from the text's own frame (text height 1 at the origin) to its place: plane, rotation and scale.</summary>
    public Transform GetTextTransform(double textscale, DimensionStyle dimstyle)
    {
      var scale = Geometry.Transform.Scale(Point3d.Origin, textscale <= 0 ? 1.0 : textscale);
      var rotate = Geometry.Transform.Rotation(TextRotationRadians, Vector3d.ZAxis, Point3d.Origin);
      return Geometry.Transform.PlaneToPlane(Plane.WorldXY, Plane) * rotate * scale;
    }
    public Transform GetTextTransform(DocObjects.ViewportInfo viewport, double textscale, DimensionStyle dimstyle) { return GetTextTransform(textscale, dimstyle); }
    public double TextRotationDegrees { get { return RhinoMath.ToDegrees(TextRotationRadians); } set { TextRotationRadians = RhinoMath.ToRadians(value); } }

    /// <summary>Rich text with the plain text in one paragraph per line.</summary>
    public static string PlainTextToRtf(string str)
    {
      var sb = new StringBuilder("{\\rtf1\\deff0{\\fonttbl{\\f0 Arial;}}\\f0 ");
      var lines = (str ?? string.Empty).Replace("\r\n", "\n").Split('\n');
      for (int i = 0; i < lines.Length; i++)
      {
        if (i > 0) sb.Append("\\par ");
        foreach (var c in lines[i])
        {
          if (c == '\\' || c == '{' || c == '}') sb.Append('\\').Append(c);
          else if (c > 127) sb.Append("\\u").Append((int)c).Append('?');
          else sb.Append(c);
        }
      }
      return sb.Append('}').ToString();
    }
    static string RtfToPlainText(string rtf)
    {
      if (string.IsNullOrEmpty(rtf) || !rtf.StartsWith("{\\rtf", StringComparison.Ordinal)) return rtf ?? string.Empty;
      var sb = new StringBuilder();
      int depth = 0;
      for (int i = 0; i < rtf.Length; i++)
      {
        char c = rtf[i];
        if (c == '{') { depth++; continue; }
        if (c == '}') { depth--; continue; }
        if (c == '\\')
        {
          if (i + 1 < rtf.Length && (rtf[i + 1] == '\\' || rtf[i + 1] == '{' || rtf[i + 1] == '}')) { if (depth == 1) sb.Append(rtf[i + 1]); i++; continue; }
          int j = i + 1;
          while (j < rtf.Length && char.IsLetter(rtf[j])) j++;
          var word = rtf.Substring(i + 1, j - i - 1);
          int k = j;
          while (k < rtf.Length && (char.IsDigit(rtf[k]) || rtf[k] == '-')) k++;
          var num = rtf.Substring(j, k - j);
          if (k < rtf.Length && rtf[k] == ' ') k++;
          if (depth == 1)
          {
            if (word == "par") sb.Append("\r\n");
            else if (word == "u" && int.TryParse(num, out int code)) { sb.Append((char)code); if (k < rtf.Length && rtf[k] == '?') k++; }
          }
          i = k - 1;
          continue;
        }
        if (depth == 1) sb.Append(c);
      }
      return sb.ToString();
    }

    /// <summary>Points the annotation is defined by, in world coordinates.</summary>
    internal virtual IEnumerable<Point3d> AnnotationPoints() { yield return m_plane.Origin; }
    internal override IEnumerable<Point3d> DefiningPoints() { return AnnotationPoints(); }
    internal override void ApplyTransform(Transform xform) { var p = m_plane; p.Transform(xform); m_plane = p; }
    internal override GeometryBase DuplicateShallowCopy()
    {
      var a = (AnnotationBase)base.DuplicateShallowCopy();
      a.m_override = m_override?.Duplicate();
      return a;
    }
  }
}
