// Stand-in for the host's Properties panel event data: the document and its selected objects.
using System;
using System.Linq;

namespace Rhino.UI
{
  public class ObjectPropertiesPageEventArgs : EventArgs
  {
    readonly DocObjects.RhinoObject[] m_objects;
    public ObjectPropertiesPageEventArgs(ObjectPropertiesPage page, RhinoDoc doc)
    {
      Page = page; Document = doc;
      m_objects = doc == null ? new DocObjects.RhinoObject[0] : doc.Objects.GetSelectedObjects(false, false).ToArray();
    }
    public ObjectPropertiesPage Page { get; }
    public RhinoDoc Document { get; }
    public uint DocRuntimeSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public DocObjects.RhinoObject[] Objects => m_objects;
    public int ObjectCount => m_objects.Length;
    public Display.RhinoViewport Viewport => Document?.Views.ActiveView?.ActiveViewport;
    public Display.RhinoView View => Document?.Views.ActiveView;
    public Guid ViewportId => Viewport?.Id ?? Guid.Empty;
    public bool IncludesObjectsType(DocObjects.ObjectType objectTypes) { return m_objects.Any(o => (o.ObjectType & objectTypes) != 0); }
    public bool IncludesObjectsType<T>() where T : DocObjects.RhinoObject { return m_objects.Any(o => o is T); }
    public T[] GetObjects<T>() where T : DocObjects.RhinoObject { return m_objects.OfType<T>().ToArray(); }
    public DocObjects.RhinoObject[] GetObjects(DocObjects.ObjectType filter) { return m_objects.Where(o => (o.ObjectType & filter) != 0).ToArray(); }
  }
}
