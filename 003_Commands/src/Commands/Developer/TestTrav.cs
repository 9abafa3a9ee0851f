/*
 * Hidden command that labels a picked mesh or SubD with text dots that show its face structure. A
 * SubD is first turned into its control-net mesh. Each ngon with five or more boundary vertices
 * gets an orange dot at the average of those vertices, showing how many faces it spans. When
 * NGonsOnly is No, each face outside any ngon also gets a dot with its side count, green for quads
 * and blue for triangles. All dots made are placed in one new group.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.Display;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestTrav : Command
  {
    public override string EnglishName => "TestTrav";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The three attribute sets differ only in color; ColorFromObject makes each dot use
      // ObjectColor rather than its layer color.
      var orange = new ObjectAttributes
      {
        LayerIndex = doc.Layers.CurrentLayerIndex,
        ObjectColor = Eto.Drawing.Colors.Orange.ToSystemDrawing(),
        ColorSource = ObjectColorSource.ColorFromObject
      };
      
      var blue = new ObjectAttributes
      {
        LayerIndex = doc.Layers.CurrentLayerIndex,
        ObjectColor = Eto.Drawing.Colors.Blue.ToSystemDrawing(),
        ColorSource = ObjectColorSource.ColorFromObject
      };
      
      var green = new ObjectAttributes
      {
        LayerIndex = doc.Layers.CurrentLayerIndex,
        ObjectColor = Eto.Drawing.Colors.Green.ToSystemDrawing(),
        ColorSource = ObjectColorSource.ColorFromObject
      };
      
      var optNgons = new OptionToggle(true, "No", "Yes");
      var go = new GetObject();
      go.SetCommandPrompt("Select a Mesh or SubD object");
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Mesh | Rhino.DocObjects.ObjectType.SubD;
      go.AddOptionToggle("NGonsOnly", ref optNgons);
      // Toggling NGonsOnly returns Option and prompts again; the loop ends on a pick or a cancel.
      while (go.Get() == GetResult.Option) {}
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      var objRef = go.Object(0);
      var targetMesh = objRef.Mesh();
      var targetSubD = objRef.SubD();

      // build a control net mesh from the SubD.
      if (null != targetSubD)
      {
        targetMesh = Mesh.CreateFromSubDControlNet(targetSubD);
      }
      
      if (null == targetMesh)
        return Result.Cancel;

      List<Guid> assembledIds = new List<Guid>();

      foreach (var ngon in targetMesh.Ngons)
      {
        var centerPoint = Point3d.Origin;
        // Ngons with fewer than five boundary vertices get no dot.
        if (ngon.BoundaryVertexCount >= 5)
        {
          foreach (var vertexIndex in ngon.BoundaryVertexIndexList())
          {
            // Vertex positions are summed and then divided by their count; for example, (0,0),
            // (2,0), (2,2), (1,3) and (0,2) average to (1, 1.4).
            centerPoint+= (Point3d)(targetMesh.Vertices[(int) vertexIndex]);
          }

          centerPoint /= ngon.BoundaryVertexIndexList().Length;
          // The dot shows how many mesh faces make up the ngon, not its vertex count.
          var ngonText = new TextDot(ngon.FaceCount.ToString(), centerPoint);
          assembledIds.Add(doc.Objects.AddTextDot(ngonText, orange));
        }
      }

      if (!optNgons.CurrentValue)
      {
        for (int i = 0; i < targetMesh.Faces.Count; i++)
        {
          // -1 marks a face that belongs to no ngon, so faces already inside an ngon get no second
          // dot.
          if (targetMesh.Ngons.NgonIndexFromFaceIndex(i) == -1)
          {
            var faceTextLocation = targetMesh.Faces.GetFaceCenter(i);
            // Every face that is not a triangle is labeled with 4 sides.
            int sides = (targetMesh.Faces[i].IsTriangle ? 3 : 4);
            var faceText = new TextDot(sides.ToString(), faceTextLocation);
            assembledIds.Add(doc.Objects.AddTextDot(faceText, sides == 4 ? green : blue));
          }
        }
      }

      // A group is created only when at least one dot was added.
      if (assembledIds.Count > 0)
      {
        doc.Groups.Add(assembledIds);
      }
      
      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
