// Stand-in for the host's section label styles.
namespace Rhino.DocObjects
{
  public enum SectionLabelStyle
  {
    None = 0,
    TextDotFromName = 1,
    TextFromName = 2,
    Above = 3,
    /// <summary>Later names: a dot (the text is also added), text only.</summary>
    Dot = TextDotFromName,
    Text = TextFromName,
    TextIsAlsoAdded = TextDotFromName,
    TextIsNotAdded = TextFromName,
    TextDot = TextDotFromName,
    TextBlock = TextFromName
  }
}
