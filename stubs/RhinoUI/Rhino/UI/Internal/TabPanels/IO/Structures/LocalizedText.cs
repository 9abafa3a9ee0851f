// Stand-in for the host's localized text of a toolbar file entry (names, tooltips, menu texts): the English text only.
namespace Rhino.UI.Internal.TabPanels.IO.Structures
{
  public class LocalizedText
  {
    public LocalizedText(string english) { English = english ?? string.Empty; }
    public string English { get; set; }
    public string GetText() { return English; }
    public string Text => English;
    public override string ToString() { return English; }
  }
}
