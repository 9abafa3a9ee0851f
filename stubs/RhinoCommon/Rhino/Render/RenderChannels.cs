// Stand-in for the host's choice of render channels (automatic, or a custom list), kept with the render settings.
namespace Rhino.Render
{
  public class RenderChannels
  {
    public enum Modes { Automatic = 0, Custom = 1 }
    public Modes Mode { get; set; } = Modes.Automatic;
    System.Guid[] m_custom = new System.Guid[0];
    /// <summary>The channels rendered in custom mode.</summary>
    public System.Guid[] CustomList { get { return (System.Guid[])m_custom.Clone(); } set { m_custom = value == null ? new System.Guid[0] : (System.Guid[])value.Clone(); } }
  }
}
