// Stand-in for the list of Properties panel pages the host asks a plug-in for.
using System.Collections.Generic;

namespace Rhino.UI
{
  public class ObjectPropertiesPageCollection
  {
    internal readonly List<ObjectPropertiesPage> m_pages = new List<ObjectPropertiesPage>();
    internal ObjectPropertiesPageCollection() { }
    public void Add(ObjectPropertiesPage page) { if (page != null) m_pages.Add(page); }
    public int Count => m_pages.Count;
    public ObjectPropertiesPage this[int index] => m_pages[index];
  }
}
