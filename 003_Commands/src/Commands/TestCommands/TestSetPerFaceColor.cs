/*
 * Hidden command that lets the user pick Brep, surface or SubD faces, asks for a color and writes
 * it as the per-face color of each picked face. Picks are first grouped by object id into lists of
 * Brep face indices or SubD face ids. Each object is then looked up, edited and committed once,
 * and the views redraw at the end.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using System.Collections.Generic;
using System.Drawing;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestSetPerFaceColor : Command
  {
    public override string EnglishName => "TestSetPerFaceColor";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      using (var go = new GetObject())
      {
        go.SetCommandPrompt("Select faces");
        go.GeometryAttributeFilter = GeometryAttributeFilter.SubSurface;
        go.GeometryFilter = ObjectType.Surface | ObjectType.MeshFace;
        // The custom filter admits only Brep, surface and SubD objects, so mesh objects are
        // excluded even though MeshFace is in the geometry filter.
        go.SetCustomGeometryFilter((rhObject, geometry, componentIndex) => rhObject is BrepObject || rhObject is SurfaceObject || rhObject is SubDObject);
        // Without a proxy Brep, SubD picks stay SubD components, which is what makes SubDFace()
        // return a face below.
        go.ProxyBrepFromSubD = false;
        // Minimum 1 and maximum 0 mean at least one face, with no upper limit.
        go.GetMultiple(1, 0);
        if (go.CommandResult() != Result.Success)
          return go.CommandResult();

        var objrefs = go.Objects();
        if (objrefs == null || objrefs.Length < 1)
          return Result.Nothing;

        var color = Color.Black;
        // Black is the starting color, and false means an empty answer is not accepted.
        var rc = RhinoGet.GetColor("Color", false, ref color);
        if (rc != Result.Success)
          return rc;

        var all_hits = new Dictionary<System.Guid, List<uint>>();
        for (int i = 0; i < objrefs.Length; i++)
        {
          using (var objref = objrefs[i])
          {
            var id = objref.ObjectId;
            // Is this a SubD objref
            var subd_face = objref.SubDFace();
            if (subd_face != null)
            {
              var element_index = subd_face.Id;
              if (!all_hits.ContainsKey(id))
                all_hits.Add(id, new List<uint>());
              all_hits[id].Add(element_index);
              continue;
            }

            // Is this a brep face
            var brep_face = objref.Face();
            if (brep_face != null)
            {
              // Brep faces are stored by FaceIndex, cast to uint to share the list type with SubD
              // face ids. The face reference is disposed once its index is read.
              var element_index = (uint)brep_face.FaceIndex;
              if (!all_hits.ContainsKey(id))
                all_hits.Add(id, new List<uint>());
              all_hits[id].Add(element_index);
              brep_face.Dispose();
            }
          }
        }

        foreach (KeyValuePair<System.Guid, List<uint>> hit in all_hits)
        {
          var rhobj = doc.Objects.Find(hit.Key);
          var brep_obj = rhobj as BrepObject;
          var subd_obj = rhobj as SubDObject;
          if (brep_obj != null)
          {
            // The faces are colored on the object's Brep geometry, and CommitChanges then writes
            // that geometry back to the document.
            var brep = brep_obj.BrepGeometry;
            for (var i = 0; i < hit.Value.Count; i++)
            {
              var index = (int)hit.Value[i];
              brep.Faces[index].PerFaceColor = color;
            }
            brep_obj.CommitChanges();
          }

          if (subd_obj != null)
          {
            var subd = subd_obj.Geometry as SubD;
            for (var i = 0; i < hit.Value.Count; i++)
            {
              var id = hit.Value[i];
              // SubD faces are located by their stored id, and an id with no matching face is
              // skipped.
              var subd_face = subd.Faces.Find(id);
              if (subd_face != null)
                subd_face.PerFaceColor = color;
            }

            subd_obj.CommitChanges();
          }
        }
        doc.Views.Redraw();
      }
      return Result.Success;
    }
  }
}
