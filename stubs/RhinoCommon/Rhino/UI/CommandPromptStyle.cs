// Stand-in for the host's command prompt styles.
namespace Rhino.UI
{
  public enum CommandPromptStyle
  {
    Links = 0,
    Buttons = 1,
    Graphical = 2
  }
}
