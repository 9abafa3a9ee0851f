// Stand-in for the older host API's plug-in interface.
namespace RMA.Rhino
{
  public abstract class IRhinoPlugIn
  {
    public enum plugin_load_time
    {
      load_plugin_when_needed = 0,
      load_plugin_at_startup = 1,
      load_plugin_when_needed_ignore_docking = 2,
      load_plugin_when_needed_or_optionsdlg = 3,
      load_plugin_when_needed_or_tabbed_dockbar = 4
    }
  }
}
