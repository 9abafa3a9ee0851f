// Stand-in for the host's command prompt locations.
namespace Rhino.UI
{
  public enum CommandPromptLocation
  {
    SeparatePanel = 0,
    Sidebar = 1,
    CommandHistory = 2,
    Bottom = 3,
    Commands = 4
  }
}
