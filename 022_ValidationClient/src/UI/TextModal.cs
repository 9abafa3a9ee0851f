/*
 * A small confirm/cancel dialog with a message label. Callers fill it in and hook up behaviour
 * through the public Message, ConfirmButton and CancelButton properties. By default it is centred
 * on its screen. The button order follows the platform: Cancel first on Mac, OK first elsewhere.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;

namespace ValidationClient.UI
{
  public class TextModal : Dialog
  {
    public Label Message { get; private set;}
    public Button CancelButton { get; private set; }
    public Button ConfirmButton { get; private set; }

    public TextModal(bool centerOnScreen = true)
    {
      ClientSize = new Size(480, 120);

      if (centerOnScreen)
      {
        var screen = Screen.Bounds;
        // On a 1920x1080 screen the 480x120 client area is placed at (960 - 240, 540 - 60) = (720,
        // 480).
        Location = new Point((int)screen.MiddleX - ClientSize.Width / 2, (int)screen.MiddleY - ClientSize.Height / 2);
      }

      CancelButton = new Button { Text = Localization.LocalizeString("Cancel", 108) };
      ConfirmButton = new Button { Text = Localization.LocalizeString("OK", 4) };

      // Making Cancel the AbortButton lets Escape trigger it; no DefaultButton is set, so Enter
      // triggers nothing by default.
      AbortButton = CancelButton;

      Message = new Label();
      var leftButton = Platform.IsMac ? CancelButton : ConfirmButton;
      var rigthButton = Platform.IsMac ? ConfirmButton : CancelButton;

      // Content
      Content = new StackLayout
      {
        Orientation = Orientation.Vertical,
        Padding = 10,
        Spacing = 10,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Items = {
          new StackLayoutItem(null, true),
          Message,
          null,
          new StackLayout
          {
            Orientation = Orientation.Horizontal,
            HorizontalContentAlignment = HorizontalAlignment.Right,
            Items = { leftButton, rigthButton }
          }
        }
      };
    }
  }
}
