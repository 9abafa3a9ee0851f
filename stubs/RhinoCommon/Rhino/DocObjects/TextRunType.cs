// Stand-in for the host's kind of text run.
namespace Rhino.DocObjects
{
  public enum TextRunType
  {
    None = 0,
    String = 1,
    NewLine = 2,
    Paragraph = 3,
    Field = 5
  }
}
