// Stand-in for Xfinium.Pdf's fixed-layout document: pages of vector drawing, saved as a PDF file.
using System.IO;

namespace Xfinium.Pdf
{
  public class PdfFixedDocument
  {
    public PdfFixedDocument() { Pages = new PdfPageCollection(); }

    public PdfPageCollection Pages { get; }
    /// <summary>The document's layers; null when it has none.</summary>
    public Graphics.OptionalContent.PdfOptionalContentProperties OptionalContentProperties { get; set; }

    public void Save(string fileName)
    {
      using (var stream = File.Create(fileName)) Save(stream);
    }

    public void Save(Stream stream) { new PdfFileWriter(this).Write(stream); }
  }
}
