// Stand-in for the host's model component kinds.
namespace Rhino.DocObjects
{
  /// <summary>
  /// Model component kinds; LinePattern and Linetype share the value 4.
  /// </summary>
  public enum ModelComponentType : uint
  {
    Unset = 0,
    Image = 1,
    TextureMapping = 2,
    Material = 3,
    LinePattern = 4,
    Linetype = 4,
    Layer = 5,
    Group = 6,
    TextStyle = 7,
    DimStyle = 8,
    RenderLight = 9,
    HatchPattern = 10,
    InstanceDefinition = 11,
    ModelGeometry = 12,
    HistoryRecord = 13,
    RenderContent = 14,
    EmbeddedFile = 15,
    ObsoleteValue = 16,
    PostEffect = 17,
    RenderMaterial = 19,
    SectionStyle = 20,
    Markup = 21,
    PageViewGroup = 22,
    LayoutDetail = 23,
    Mixed = 0xFFFFFFFE
  }
}
