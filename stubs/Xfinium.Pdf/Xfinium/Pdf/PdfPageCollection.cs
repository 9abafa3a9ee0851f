// Stand-in for Xfinium.Pdf's page list.
using System.Collections;
using System.Collections.Generic;

namespace Xfinium.Pdf
{
  public class PdfPageCollection : IEnumerable<PdfPage>
  {
    readonly List<PdfPage> m_pages = new List<PdfPage>();

    public int Count => m_pages.Count;
    public PdfPage this[int index] => m_pages[index];

    /// <summary>Adds a letter-size page (612 x 792 points).</summary>
    public PdfPage Add()
    {
      var page = new PdfPage();
      m_pages.Add(page);
      return page;
    }

    public IEnumerator<PdfPage> GetEnumerator() { return m_pages.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
