// Stand-in for the host's interface of an Options page control shown by an OptionsPageHost.
namespace Rhino.UI.Internal.OptionsPages
{
  public interface IOptionsPage
  {
    bool OnShowPage();
    bool OnHidePage();
    bool OnApply();
    void OnCancel();
    void OnDefaults();
    Commands.Result RunScript(RhinoDoc doc, Commands.RunMode mode);
  }
}
