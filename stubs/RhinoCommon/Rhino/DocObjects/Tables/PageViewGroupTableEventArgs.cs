// Stand-in for what the host tells when a document's layout groups change.
namespace Rhino.DocObjects.Tables
{
  public enum PageViewGroupTableEventType { Added = 0, Deleted = 1, Modified = 2, Sorted = 3 }

  public class PageViewGroupTableEventArgs : System.EventArgs
  {
    internal PageViewGroupTableEventArgs(RhinoDoc doc, PageViewGroupTableEventType type, int index) { Document = doc; EventType = type; GroupIndex = index; }
    public RhinoDoc Document { get; }
    public PageViewGroupTableEventType EventType { get; }
    public int GroupIndex { get; }
  }
}
