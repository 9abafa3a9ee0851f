// Stand-in for the host's choice of where an object takes its clipping-plane participation from.
namespace Rhino.DocObjects
{
  public enum ObjectClipParticipationSource
  {
    FromLayer = 0,
    FromObject = 1,
    FromParent = 3
  }
}
