// Stand-in for Xfinium.Pdf's optional content group: a PDF layer a reader can show or hide.
namespace Xfinium.Pdf.Graphics.OptionalContent
{
  public class PdfOptionalContentGroup
  {
    public PdfOptionalContentGroup() { }
    public PdfOptionalContentGroup(string name) { Name = name; }

    public string Name { get; set; }
    /// <summary>Shown when the file is opened.</summary>
    public bool Visible { get; set; } = true;
  }
}
