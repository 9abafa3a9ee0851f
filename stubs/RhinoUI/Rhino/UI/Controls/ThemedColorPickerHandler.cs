// Stand-in for the host's themed colour picker handler (macOS): Eto's themed colour picker.
namespace Rhino.UI.Controls
{
  public class ThemedColorPickerHandler : Eto.Forms.ThemedControls.ThemedColorPickerHandler
  {
  }
}
