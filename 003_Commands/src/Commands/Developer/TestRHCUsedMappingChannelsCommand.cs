/*
 * Reports which texture mapping channels the picked object's render material uses. For the
 * diffuse, transparency and bump slots in turn, it checks whether the slot's texture is switched
 * on and projects through a mapping channel, then prints that channel number with the mapping type
 * the object has on it, or notes that the object has no mapping on that channel.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using Rhino.Render;

namespace Commands.Commands.Developer
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestRHCUsedMappingChannelsCommand : Rhino.Commands.Command
  {
    /// <summary>
    /// Set by the constructor and returned by Instance, which is null until the command has been
    /// created.
    /// </summary>
    static TestRHCUsedMappingChannelsCommand _instance;
    public TestRHCUsedMappingChannelsCommand()
    {
      _instance = this;
    }

    ///<summary>The only instance of the TestRHCUsedMappingChannels command.</summary>
    public static TestRHCUsedMappingChannelsCommand Instance
    {
      get { return _instance; }
    }

    public override string EnglishName
    {
      get { return "TestRHCUsedMappingChannels"; }
    }

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      ObjRef objref = null;
      using (GetObject go = new GetObject())
      {
        go.SetCommandPrompt("Select object");
        go.GeometryFilter = Rhino.DocObjects.ObjectType.Brep | Rhino.DocObjects.ObjectType.Extrusion | Rhino.DocObjects.ObjectType.Mesh;
        if (go.Get() != Rhino.Input.GetResult.Object)
          return go.CommandResult();

        objref = go.Object(0);
      }
      var rhino_object = doc.Objects.FindId(objref.ObjectId);
      if (rhino_object != null)
      {
        var mat = rhino_object.GetRenderMaterial(true);
        if (mat != null)
        {
          // Only these three slots are checked, and the output follows this order.
          List<Rhino.Render.RenderMaterial.StandardChildSlots> child_slots = new List<RenderMaterial.StandardChildSlots>();
          child_slots.Add(Rhino.Render.RenderMaterial.StandardChildSlots.Diffuse);
          child_slots.Add(Rhino.Render.RenderMaterial.StandardChildSlots.Transparency);
          child_slots.Add(Rhino.Render.RenderMaterial.StandardChildSlots.Bump);

          foreach (var child_slot in child_slots)
          {
            // See if this child slot is used.
            if (mat.GetTextureOnFromUsage(child_slot))
            {
              // Get the texture.
              Rhino.Render.RenderTexture tex = mat.GetTextureFromUsage(child_slot);
              // A slot can be switched on while holding no texture; such slots are skipped without
              // output.
              if (tex != null)
              {
                // Which texture mapping channel will it use?
                if (tex.GetProjectionMode() == TextureProjectionMode.MappingChannel)
                {
                  int chan = tex.GetMappingChannel();
                  // The channel number comes from the texture but the mapping is looked up on the
                  // object, so null means this object has nothing on that channel.
                  Rhino.Render.TextureMapping map = rhino_object.GetTextureMapping(chan);
                  if (map != null)
                    RhinoApp.WriteLine($"{child_slot.ToString()} texture uses mapping channel {chan}: {map.MappingType.ToString()}");
                  else
                    RhinoApp.WriteLine($"{child_slot.ToString()} texture uses mapping channel {chan}: <channel does not exist>");
                }
              }
            }
          }
        }
      }

      return Result.Success;
    }
  }
}
