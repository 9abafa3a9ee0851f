// Stand-in for the host's viewport control (label, text box, check box, radio button, grid): a user-interface
// object with a tooltip, colours, the grid that holds it, and a command it can run on a click.
namespace Rhino.UI
{
  public abstract class UserInterfaceControl : UserInterfaceObject
  {
    System.Drawing.SizeF m_size;
    /// <summary>The control's size in pixels; a zero side lets the control size itself to its content.</summary>
    public new System.Drawing.SizeF Size
    {
      get { return m_size; }
      set { m_size = value; base.Size = System.Drawing.Size.Round(value); }
    }
    public string Tooltip { get; set; }
    /// <summary>True while the control takes the keys (a text box being edited).</summary>
    public bool HasKeyboardFocus { get; internal set; }
    /// <summary>The grid the control sits in, or null for a control placed on its own.</summary>
    public UserInterfaceGrid Parent { get; internal set; }
    public System.Drawing.Color BackgroundColor { get; set; } = System.Drawing.Color.Transparent;
    public System.Drawing.Color BorderColor { get; set; } = System.Drawing.Color.Transparent;
    public float CornerRadius { get; set; }
    public float BorderThickness { get; set; }

    /// <summary>Runs the control's command (OnRunCommand) on the document of the view the mouse is over.</summary>
    protected Commands.Result RunCommand(MouseState mouse)
    {
      var doc = mouse?.View?.Document ?? RhinoDoc.ActiveDoc;
      return OnRunCommand(doc, Commands.RunMode.Interactive, mouse);
    }
    protected virtual Commands.Result OnRunCommand(RhinoDoc doc, Commands.RunMode mode, MouseState mouse) { return Commands.Result.Nothing; }
  }
}
