/*
 * Pairs a Rhino layer with the PDF optional content group made for it.
 */
using Rhino.DocObjects;
using Xfinium.Pdf.Graphics;
using Xfinium.Pdf.Graphics.OptionalContent;

namespace ExportPDF
{
  class NodeData
  {
    public Layer Layer { get; set; }
    public PdfOptionalContentGroup OCG { get; set; }
  }
}
