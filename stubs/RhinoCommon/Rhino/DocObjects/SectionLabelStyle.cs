// Stand-in for the host's section label styles.
namespace Rhino.DocObjects
{
  public enum SectionLabelStyle
  {
    None = 0,
    TextDotFromName = 1,
    TextFromName = 2,
    Above = 3
  }
}
