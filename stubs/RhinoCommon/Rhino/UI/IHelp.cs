// Stand-in for the host's help-page interface of panels and pages.
namespace Rhino.UI
{
  public interface IHelp
  {
    string HelpUrl { get; }
  }
}
