// Stand-in for the kinds of container the host's public container API makes (the name as the host spells it).
namespace Rhino.UI.TabPanels
{
  public enum TabPanelCollecitonType
  {
    Panel,
    ToolBar
  }
}
