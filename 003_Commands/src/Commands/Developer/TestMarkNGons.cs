/*
 * Labels a selected mesh, or a SubD through its control-net mesh, with text dots: each ngon with
 * at least five boundary vertices gets an orange dot showing its face count at the average of its
 * boundary vertices, and unless NGonsOnly is Yes, each face outside any ngon gets a blue 3 or
 * green 4. All dots go on the current layer and are grouped.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.DocObjects;
using Eto.Drawing;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.TestCommand)]
  public class TestMarkNGons : Command
  {
    public override string EnglishName => "TestMarkNGons";

    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      var ngonAttribs = new ObjectAttributes
      {
        LayerIndex = doc.Layers.CurrentLayerIndex,
        ObjectColor = Colors.Orange.ToSystemDrawing(),
        ColorSource = ObjectColorSource.ColorFromObject
      };
      var triAttribs = new ObjectAttributes
      {
        LayerIndex = doc.Layers.CurrentLayerIndex,
        ObjectColor = Colors.Blue.ToSystemDrawing(),
        ColorSource = ObjectColorSource.ColorFromObject
      };
      var quadAttribs = new ObjectAttributes
      {
        LayerIndex = doc.Layers.CurrentLayerIndex,
        ObjectColor = Colors.Green.ToSystemDrawing(),
        ColorSource = ObjectColorSource.ColorFromObject
      };

      var optNgonsOnly = new OptionToggle(true, "No", "Yes");
      var go = new GetObject();
      go.SetCommandPrompt("Select a Mesh or SubD object");
      go.GeometryFilter = ObjectType.Mesh | ObjectType.SubD;
      go.AddOptionToggle("NGonsOnly", ref optNgonsOnly);
      // Option clicks only flip the toggle and prompt again; the loop exits on an object pick or
      // any other result.
      while (go.Get() == GetResult.Option)
      {
      }
      // A cancelled selection still ends with Success, adding nothing.
      if (go.CommandResult() != Result.Success)
        return Result.Success;

      var objref = go.Object(0);
      var mesh = objref.Mesh();
      var subd = objref.SubD();
      if (subd != null)
        mesh = Mesh.CreateFromSubDControlNet(subd);
      if (mesh == null)
        return Result.Success;

      var ids = new List<Guid>();
      foreach (var ngon in mesh.Ngons)
      {
        var centroid = Point3d.Origin;
        // Ngons with three or four boundary vertices are skipped here, and their faces are also
        // skipped by the face pass below because they belong to an ngon.
        if (ngon.BoundaryVertexCount < 5)
          continue;

        foreach (var v in ngon.BoundaryVertexIndexList())
          centroid += mesh.Vertices[(int) v];
        // Example: five boundary vertices whose x coordinates sum to 20 put the dot at x = 20 / 5
        // = 4.
        centroid /= ngon.BoundaryVertexIndexList().Length;
        var faceCount = ngon.FaceCount;
        var dot = new TextDot(faceCount.ToString(), centroid);
        ids.Add(doc.Objects.AddTextDot(dot, ngonAttribs));
      }

      if (!optNgonsOnly.CurrentValue)
      {
        for (int i = 0; i < mesh.Faces.Count; i++)
        {
          if (mesh.Ngons.NgonIndexFromFaceIndex(i) != -1)
            continue;

          var centroid = mesh.Faces.GetFaceCenter(i);
          // A face that is not a triangle is treated as a quad, labelled 4 and colored green.
          var numEdges = mesh.Faces[i].IsTriangle ? 3 : 4;
          var dot = new TextDot(numEdges.ToString(), centroid);
          ids.Add(doc.Objects.AddTextDot(dot, numEdges == 4 ? quadAttribs : triAttribs));
        }
      }

      // Grouping is skipped when no dot was added, so an empty group is never created.
      if (ids.Count > 0)
        doc.Groups.Add(ids);
      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
