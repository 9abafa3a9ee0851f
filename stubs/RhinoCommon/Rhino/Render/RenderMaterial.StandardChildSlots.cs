// Stand-in for the host's standard material texture slots and the lookup of a material's texture by slot.
namespace Rhino.Render
{
  public abstract partial class RenderMaterial
  {
    public enum StandardChildSlots
    {
      None = 0,
      Diffuse = 1,
      Transparency = 2,
      Bump = 3,
      PbrSubsurface = 4
    }

    /// <summary>The child slot a standard slot keeps its texture in.</summary>
    static string ChildSlotNameFromUsage(StandardChildSlots slot)
    {
      switch (slot)
      {
        case StandardChildSlots.Diffuse: return "bitmap-texture";
        case StandardChildSlots.Transparency: return "transparency-texture";
        case StandardChildSlots.Bump: return "bump-texture";
        case StandardChildSlots.PbrSubsurface: return "pbr-subsurface";
        default: return null;
      }
    }

    /// <summary>The texture in the slot's child slot, or null.</summary>
    public RenderTexture GetTextureFromUsage(StandardChildSlots slot)
    {
      var name = ChildSlotNameFromUsage(slot);
      return name == null ? null : FindChild(name) as RenderTexture;
    }

    /// <summary>True when the slot's child slot is on and holds a texture.</summary>
    public bool GetTextureOnFromUsage(StandardChildSlots slot)
    {
      var name = ChildSlotNameFromUsage(slot);
      return name != null && ChildSlotOn(name);
    }
  }
}
