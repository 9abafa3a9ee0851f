// Stand-in for the host's section style dialog: a name for the style; accepting it adds the style to the document
// (Add) or changes the document's style of that id (Edit).
using Eto.Forms;
using Rhino.DocObjects;

namespace Rhino.UI.DialogPanels
{
  public class SectionStyleCommandDialog : Forms.CommandDialog
  {
    readonly TextBox m_name = new TextBox();

    public SectionStyleCommandDialog(uint documentSerialNumber, SectionStyle style, RhinoObject[] objects, SectionStyleDialogMode mode)
    {
      DocumentRuntimeSerialNumber = documentSerialNumber;
      Style = style?.Duplicate() ?? new SectionStyle();
      Objects = objects ?? new RhinoObject[0];
      Mode = mode;
      Title = mode == SectionStyleDialogMode.Add ? "New Section Style" : "Section Style";
      m_name.Text = Style.Name;
      m_name.TextChanged += (s, e) => Style.Name = m_name.Text;
      Content = m_name;
      Closed += (s, e) => { if (Result == Commands.Result.Success) Apply(); };
    }

    public uint DocumentRuntimeSerialNumber { get; }
    /// <summary>The style being edited (a copy of the one given).</summary>
    public SectionStyle Style { get; }
    /// <summary>The objects the dialog was opened for.</summary>
    public RhinoObject[] Objects { get; }
    public SectionStyleDialogMode Mode { get; }
    /// <summary>The document index of the added or changed style; -1 until the dialog is accepted.</summary>
    public int StyleIndex { get; private set; } = -1;

    void Apply()
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerialNumber);
      if (doc == null) return;
      if (Mode == SectionStyleDialogMode.Add)
        StyleIndex = doc.SectionStyles.Add(Style);
      else if (doc.SectionStyles.Modify(Style, Style.Id, false))
        StyleIndex = doc.SectionStyles.FindId(Style.Id).Index;
    }
  }
}
