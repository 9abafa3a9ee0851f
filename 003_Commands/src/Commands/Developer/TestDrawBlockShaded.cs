/*
 * Previews the document's first block definition as a shaded, translated image through a display
 * conduit, while a Preview toggle lets the user switch it on and off; the conduit draws only while
 * enabled and is switched off before the command returns.
 */
namespace Commands.Commands.Developer
{
  using System.Drawing;
  using System.Linq;
  using Rhino;
  using Rhino.Commands;
  using Rhino.DocObjects;
  using Rhino.Display;
  using Rhino.Geometry;
  using Rhino.Input;
  using Rhino.Input.Custom;
  using Rhino.UI;

  // Test code to preview a block with the Rhino SDK.
  [CommandStyle(Style.TestCommand)]
  public sealed class DrawBlockShaded : Command
  {
    /// <summary>
    /// Holds the conduit created for the current run so the prompt loop and the cleanup work on the
    /// same instance.
    /// </summary>
    ShadedBlockConduit m_conduit;

    public override string EnglishName => "TestDrawBlockShaded";

    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      InstanceDefinition definition = doc.InstanceDefinitions.FirstOrDefault();
      if (definition == null)
      {
        RhinoApp.WriteLine("No block definitions found.");
        return Result.Failure;
      }

      // The preview is drawn 10 units along x from the block's definition position.
      Transform xform = Transform.Translation(new Vector3d(10,0,0));
      m_conduit = new ShadedBlockConduit(definition, xform);
      m_conduit.Enabled = true;
      doc.Views.Redraw();

      var get = new GetOption();
      get.SetCommandPrompt("Block preview");

      var option = new OptionToggle(true, "Off", "On");
      get.AddOptionToggle("Preview", ref option);
      get.AcceptNothing(true);
      // An option click switches the conduit to match the toggle and redraws; Enter or Escape ends
      // the loop, and both end the command with Success.
      while (true)
      {
        GetResult gr = get.Get();
        if (gr == GetResult.Nothing || gr == GetResult.Cancel)
          break;

        m_conduit.Enabled = option.CurrentValue;
        doc.Views.Redraw();
      }

      // Disabling here keeps the preview from staying in the viewports after the command ends.
      m_conduit.Enabled = false;
      doc.Views.Redraw();
      return Result.Success;
    }
  }

  public sealed class ShadedBlockConduit : DisplayConduit
  {
    private InstanceDefinition m_def;
    private Transform m_xform;

    public ShadedBlockConduit(InstanceDefinition def, Transform xform)
    {
      m_def = def;
      m_xform = xform;
    }

    // Overridden to add a fixed box to the set of things that need to
    // be on the screen when zooming in on things
    protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
    {
      base.CalculateBoundingBox(e);
      // a 40 x 40 x 40 cube with one corner at the origin
      BoundingBox bbox = new BoundingBox(new Point3d(0, 0, 0), new Point3d(40, 40, 40));
      e.IncludeBoundingBox(bbox);
    }

    protected override void PostDrawObjects(DrawEventArgs e)
    {
      base.PostDrawObjects(e);
      // The material is rebuilt every frame from the current layer color, so changing the current
      // layer recolors the preview on the next redraw.
      Color color = e.RhinoDoc.Layers.CurrentLayer.Color;
      DisplayMaterial mat = e.Display.SetupDisplayMaterial(color);
      // Surface edges are turned off on this pipeline's attributes before the block is drawn.
      e.Display.DisplayPipelineAttributes.ShowSurfaceEdges = false;
      e.Display.DrawInstanceDefinitionShaded(m_def, mat, m_xform);
    }
  }
}
