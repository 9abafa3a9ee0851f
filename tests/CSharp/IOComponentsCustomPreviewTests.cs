using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// The custom preview of part 032 (IOComponents.gha, "Custom Preview (WIP)"): placed in a
  /// document and solved, it collects each geometry with its material, wire colour, linetype and
  /// transform for the viewports, the render preview and the bake.
  /// </summary>
  public class IOComponentsCustomPreviewTests
  {
    static readonly object Server = Grasshopper.Instances.ComponentServer;

    const string CustomPreview = "{1E345F62-692C-4900-9B65-3885863FD9E4}";

    static IGH_Component PreviewOf(IGH_Goo geometry, Transform transform)
    {
      var c = Place(CustomPreview);
      Set(c, 0, geometry);
      Set(c, 2, new GH_Colour(Color.Red));
      Set(c, 4, new GH_Transform(transform));
      c.OnPingDocument().NewSolution(false);
      return c;
    }

    [Fact]
    public void CollectsTheTransformedGeometryAndBakesItWithItsColour()
    {
      var box = new BoundingBox(0, 0, 0, 2, 3, 4);
      var c = PreviewOf(new GH_Mesh(Mesh.CreateFromBox(box, 1, 1, 1)), Transform.Translation(0, 0, 10));
      Assert.Equal("", Messages(c, GH_RuntimeMessageLevel.Error) + Messages(c, GH_RuntimeMessageLevel.Warning));

      // The preview box is the geometry's, moved by the transform.
      var preview = (IGH_PreviewObject)c;
      Assert.Equal(new Point3d(0, 0, 10), preview.ClippingBox.Min);
      Assert.Equal(new Point3d(2, 3, 14), preview.ClippingBox.Max);

      var bake = (IGH_BakeAwareObject)c;
      Assert.True(bake.IsBakeCapable);
      var doc = new Rhino.RhinoDoc();
      var ids = new System.Collections.Generic.List<System.Guid>();
      bake.BakeGeometry(doc, null, ids);
      var baked = doc.Objects.FindId(ids.Single());
      Assert.Equal(Rhino.DocObjects.ObjectColorSource.ColorFromObject, baked.Attributes.ColorSource);
      Assert.Equal(Color.Red.ToArgb(), baked.Attributes.ObjectColor.ToArgb());
      // A mesh shows its material: the default one, with the document's preview meshing.
      Assert.Equal(Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject, baked.Attributes.MaterialSource);
      Assert.NotNull(baked.Attributes.CustomMeshingParameters);
    }

    [Fact]
    public void RejectsAnInvalidTransformAndCollectsNothing()
    {
      var bad = Transform.Identity;
      bad[0, 3] = double.NaN;
      var c = PreviewOf(new GH_Point(new Point3d(1, 2, 3)), bad);
      Assert.Contains("Some geometry transform is not valid", Messages(c, GH_RuntimeMessageLevel.Error));
      Assert.False(((IGH_PreviewObject)c).ClippingBox.IsValid);
      Assert.False(((IGH_BakeAwareObject)c).IsBakeCapable);
    }
  }
}
