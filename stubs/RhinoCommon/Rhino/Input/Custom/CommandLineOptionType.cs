// Stand-in for the host's kinds of command-line options.
namespace Rhino.Input.Custom
{
  public enum CommandLineOptionType
  {
    Simple = 0,
    List = 1,
    Toggle = 2,
    Number = 3,
    Integer = 4,
    Color = 5,
    String = 6
  }
}
