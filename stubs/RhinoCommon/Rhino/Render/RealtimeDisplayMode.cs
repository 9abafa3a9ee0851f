// Stand-in for the host's realtime display mode (the renderer of a view in a realtime mode): it keeps its paused and locked states and renders nothing.
namespace Rhino.Render
{
  public class RealtimeDisplayMode
  {
    internal RealtimeDisplayMode() { }
    /// <summary>Whether rendering is suspended.</summary>
    public bool Paused { get; set; }
    /// <summary>Whether the view is locked to the frame already rendered.</summary>
    public bool Locked { get; set; }
  }
}
