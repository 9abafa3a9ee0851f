// Stand-in for the host's choice of layer properties a named layer state restores.
namespace Rhino.DocObjects.Tables
{
  [System.Flags]
  public enum RestoreLayerProperties : uint
  {
    None = 0,
    Current = 1,
    Visible = 2,
    Locked = 4,
    Color = 8,
    Linetype = 16,
    PrintColor = 32,
    PrintWidth = 64,
    ClippingPlanes = 128,
    All = 0xFFFFFFFF
  }
}
