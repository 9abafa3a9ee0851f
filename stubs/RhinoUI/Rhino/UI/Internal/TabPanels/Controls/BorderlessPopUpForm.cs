// Stand-in for the host's borderless pop-up form (drop-down lists and pickers that close when they lose focus).
namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class BorderlessPopUpForm : Eto.Forms.Form
  {
    /// <param name="closeOnDeactivate">The stand-in keeps the form open; its owner closes it.</param>
    public BorderlessPopUpForm(bool closeOnDeactivate)
    {
      CloseOnDeactivate = closeOnDeactivate;
      WindowStyle = Eto.Forms.WindowStyle.None;
      ShowInTaskbar = false;
      Resizable = false;
    }

    public bool CloseOnDeactivate { get; }
  }
}
