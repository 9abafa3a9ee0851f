// Stand-in for the host's depth bias of drawn lines.
namespace Rhino.Display
{
  public enum ZBiasMode { Disabled = 0, TowardsCamera = 1, AwayFromCamera = 2, Custom = 3, NearPlane = 4 }
}
