// Stand-in for Xfinium.Pdf's optional content properties: the document's layers, in order.
using System.Collections.Generic;

namespace Xfinium.Pdf.Graphics.OptionalContent
{
  public class PdfOptionalContentProperties
  {
    public List<PdfOptionalContentGroup> OptionalContentGroups { get; } = new List<PdfOptionalContentGroup>();
  }
}
