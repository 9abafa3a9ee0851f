// Stand-in for the older host API's command context: how a command was started and on which document.
namespace RMA.Rhino
{
  public class IRhinoCommandContext
  {
    public enum COMMAND_STYLE
    {
      interactive = 0,
      script = 1,
      batch = 2
    }

    public COMMAND_STYLE m_style;
    public MRhinoDoc m_doc;
  }
}
