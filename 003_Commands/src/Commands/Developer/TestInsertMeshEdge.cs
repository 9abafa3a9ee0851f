/*
 * Hidden command that lets the user pick one mesh face as a subobject. A triangle face ends the
 * command with Failure. A quad face is split along its A–C diagonal into two triangles, and the
 * original face is deleted. Normals are then recomputed, the mesh is compacted and it replaces the
 * original object by id. PGDrawLinesConduit draws its L1 line in red after objects and adds
 * nothing to the bounding box.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Collections;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  internal class PGDrawLinesConduit : DisplayConduit
  {
    public Line L1 { get; set; }
    protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
    {
    }

    protected override void PostDrawObjects(DrawEventArgs e)
    {
      e.Display.DrawLine(L1, System.Drawing.Color.Red);
    }
  }

  [CommandStyle(Style.Hidden)]
  public class InsertMeshEdge : Command
  {
    public override string EnglishName => "TestInsertMeshEdge";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var gm = new GetObject();
      gm.SetCommandPrompt("Select a mesh face");
      gm.SubObjectSelect = true;
      gm.GeometryFilter = ObjectType.MeshFace;

      gm.Get();
      if (gm.CommandResult() != Result.Success)
        return gm.CommandResult();

      var objRef = gm.Object(0);
      var robj = objRef.Object();
      // With subobject selection, the component index is the index of the picked face within the
      // mesh.
      var findex = objRef.GeometryComponentIndex.Index;
      var guid = objRef.ObjectId;

      var mesh = objRef.Mesh();
      var verts = mesh.Vertices;
      var faces = mesh.Faces;

      var face = mesh.Faces[findex];
      if (face.IsTriangle)
      {
        RhinoApp.WriteLine("Got a tri face");
        return Result.Failure;
      }
      else
      {
        RhinoApp.WriteLine("Got a quad face");
        // The quad becomes triangles A-B-C and A-C-D. They are appended at the end of the face
        // list, so findex still points to the original quad when it is deleted.
        mesh.Faces.AddFace(face.A, face.B, face.C);
        mesh.Faces.AddFace(face.A, face.C, face.D);

        var removeFaceIndexes = new List<int>() { findex };
        var ln1 = new Line(verts[0], verts[2]);
        var ln2 = new Line(verts[1], verts[3]);

        mesh.Faces.DeleteFaces(removeFaceIndexes);
        // The face list has just changed, so normals are recomputed before the mesh goes back into
        // the document.
        mesh.Normals.ComputeNormals();
        mesh.Compact();

        doc.Objects.Replace(guid, mesh);
        doc.Views.Redraw();

        RhinoApp.WriteLine("Oh, Hello Rhino");
        return Result.Success;
      }
    }
  }
}
