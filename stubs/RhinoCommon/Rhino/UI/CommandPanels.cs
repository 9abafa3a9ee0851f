// Stand-in for the host's command-line panel settings: the console is the command line here, so the
// Eto command UI is off unless a test turns it on.
namespace Rhino.UI
{
  public static class CommandPanels
  {
    public static bool UseEtoCommandUI { get; set; }
    public static CommandPromptLocation PromptLocation { get; set; } = CommandPromptLocation.SeparatePanel;
    public static CommandPromptStyle PromptStyle { get; set; } = CommandPromptStyle.Links;
  }
}
