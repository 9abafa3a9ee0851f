// Stand-in for one result object of a history replay: the new geometry replaces the object's.
using System;

namespace Rhino.DocObjects
{
  public class ReplayHistoryResult
  {
    readonly RhinoDoc m_doc;
    internal ReplayHistoryResult(RhinoDoc doc, RhinoObject existing) { m_doc = doc; ExistingObject = existing; }
    public RhinoObject ExistingObject { get; }
    public bool UpdateToBrep(Geometry.Brep brep, ObjectAttributes attributes)
    {
      if (brep == null || ExistingObject == null) return false;
      return m_doc.Objects.Replace(ExistingObject.Id, brep);
    }
  }
}
