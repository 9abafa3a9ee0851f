// Stand-in for the older host API's document: a view on the host document.
namespace RMA.Rhino
{
  public class MRhinoDoc
  {
    public MRhinoDoc(global::Rhino.RhinoDoc doc) { Document = doc; }

    public global::Rhino.RhinoDoc Document { get; }

    /// <summary>Redraws the document's views; nothing is drawn here.</summary>
    public void Regen() { }
    public double AbsoluteTolerance() { return Document.ModelAbsoluteTolerance; }
    public double AngleToleranceRadians() { return Document.ModelAngleToleranceRadians; }
    public double AngleToleranceDegrees() { return Document.ModelAngleToleranceDegrees; }
    /// <summary>Asks for a redraw later; nothing is drawn here.</summary>
    public void DeferredRedraw() { }
  }
}
