// Stand-in for the host's kind of text run.
namespace Rhino.DocObjects
{
  public enum TextRunType
  {
    None = 0,
    String = 1,
    NewLine = 2,
    Paragraph = 3,
    Field = 5,
    // the host's names of the kinds above, and the breaks of wrapped text and of table cells
    Text = String,
    NewParagraph = Paragraph,
    WordBreak = 6,
    MajorCellBreak = 7,
    MinorCellBreak = 8,
    NextRowOffset = 9,
    // line breaks, tabs and list markup of edited text
    LineBreak = NewLine,
    Tab = 10,
    BulletList = 11,
    NumberedList = 12,
    IncreaseListIndent = 13,
    DecreaseListIndent = 14
  }
}
