// Stand-in for the CAD host's document: it keeps its objects in memory.
namespace Rhino
{
  public class RhinoDoc
  {
    static RhinoDoc s_active;

    public static RhinoDoc ActiveDoc
    {
      get { return s_active ?? (s_active = new RhinoDoc()); }
      set { s_active = value; }
    }

    public string Name { get; set; }
  }
}
