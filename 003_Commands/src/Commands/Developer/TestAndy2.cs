using Rhino;
using Rhino.Commands;

using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Display;
using Rhino.PlugIns;
using Rhino.Render.CustomRenderMeshes;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestAndy2 : Command
  {
    public override string EnglishName => nameof(TestAndy2);

    /// <summary>
    /// Registers two providers 100 times to stress registration. p0 is disposed right after a
    /// successful registration, so the manager must cope with a disposed provider. p1 stays
    /// registered, so each run leaves 100 more behind.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      for (int i = 0; i < 100; i++)
      {
        //create the render mesh provider
        var p0 = new MyProvider();
        var p1 = new MyProvider();

        //register our custom render meshes with the DisplayPipelineMeshManager
        if (RenderMeshProvider.RegisterProvider(p0, PlugIn))
          p0.Dispose();
        RenderMeshProvider.RegisterProvider(p1, PlugIn);
      }
      return Result.Success;
    }

    /// <summary>
    /// Provider that never asks for custom meshes, so only the register and dispose path is
    /// exercised.
    /// </summary>
    internal class MyProvider : RenderMeshProvider
    {
      public override string Name => "TestAndyProvider";

      /// <summary>
      /// This function is called by the DisplayPipeline when it wants to be updated with new values.
      /// We return true if we are interested in drawing the object given the current viewport.
      /// </summary>
      public override bool HasCustomRenderMeshes(
        MeshType mt,
        ViewportInfo vp,
        RhinoDoc doc,
        System.Guid objectId,
        ref Flags flags,
        PlugIn plugin,
        DisplayPipelineAttributes attrs)
      {
        // Returning false means the pipeline has no reason to call RenderMeshes for this object.
        return false;
      }

      /// <summary>
      /// This function is called by the DisplayPipeline when it wants the render mesh(es) that we
      /// specified in "HasCustomRenderMeshes". If we have specified more than one in
      /// "HasCustomRenderMeshes", then this function can get called more than once.
      /// </summary>
      public override RenderMeshes RenderMeshes(
        MeshType mt,
        ViewportInfo vp,
        RhinoDoc doc,
        System.Guid objectId,
        System.Collections.Generic.List<InstanceObject> ancestry,
        ref Flags flags,
        RenderMeshes previousPrimitives,
        PlugIn plugin,
        DisplayPipelineAttributes attrs)
      {
        return null;
      }
    }
  }
}
