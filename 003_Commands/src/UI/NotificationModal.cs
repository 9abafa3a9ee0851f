/*
 * Shows one notification as a modal dialog with a severity icon, the message text and up to three
 * buttons whose labels and visibility come from the notification. The constructor creates the
 * controls and layout, and _refreshView copies the notification's fields into them. While the
 * dialog is shown, _refreshView runs again on every PropertyChanged of the notification, and that
 * subscription ends when the dialog closes. Confirm and alternate clicks pass Confirm or Alternate
 * to the notification's ButtonClicked callback. Any close passes Closed, unless SilentClose set
 * the flag first.
 */
using System;
using System.ComponentModel;
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;
using Size = Eto.Drawing.Size;

namespace Commands.UI
{
  class NotificationModal : AutoSizingDialogCommands<bool>
  {
    Button _cancelButton;
    Button _confirmButton;
    Button _alternateButton;
    ImageView _imageView;
    Label _messageLabel;
    /// <summary>
    /// Set only by SilentClose, so that a single close skips the Closed callback; the Closing
    /// handler resets it after every close.
    /// </summary>
    bool _silentClose;

    void _refreshView()
    {
      _cancelButton.Text = Notification.CancelButtonTitle ?? Localization.LocalizeString("Cancel", 1296);
      // The confirm button is hidden when it has no title or when no callback exists to receive
      // the click, and it stops being the default button so a hidden control is never the default.
      if (string.IsNullOrEmpty(Notification.ConfirmButtonTitle) || Notification.ButtonClicked == null)
      {
        _confirmButton.Visible = false;
        DefaultButton = null;
      }
      else
      {
        _confirmButton.Visible = true;
        DefaultButton = _confirmButton;
        _confirmButton.Text = Notification.ConfirmButtonTitle;
      }
      // The alternate button follows the same rule, but it is never made the default button.
      if (string.IsNullOrEmpty(Notification.AlternateButtonTitle) || Notification.ButtonClicked == null)
      {
        _alternateButton.Visible = false;
      }
      else
      {
        _alternateButton.Visible = true;
        _alternateButton.Text = Notification.AlternateButtonTitle;
      }
      Title = Notification.Title;
      _messageLabel.Text = Notification.Message;

      var image = string.Empty;
      // Each severity picks an icon name, and any value not listed falls back to "info". For
      // example, Warning yields "Rhino.UI.Resources.warning128_128.png".
      switch (Notification.SeverityLevel)
      {
        case Rhino.Runtime.Notifications.Notification.Severity.Debug:
          image = "debug";
          break;
        case Rhino.Runtime.Notifications.Notification.Severity.Info:
          image = "info";
          break;
        case Rhino.Runtime.Notifications.Notification.Severity.Warning:
          image = "warning";
          break;
        case Rhino.Runtime.Notifications.Notification.Severity.Serious:
          image = "serious";
          break;
        case Rhino.Runtime.Notifications.Notification.Severity.Critical:
          image = "critical";
          break;
        default:
          image = "info";
          break;
      }
      _imageView.Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet($"Rhino.UI.Resources.{image}128_128.png");
    }

    public Rhino.Runtime.Notifications.Notification Notification { get; private set; }

    public NotificationModal(Rhino.Runtime.Notifications.Notification notification, bool centerOnScreen = true)
    {
      if (centerOnScreen)
      {
        var screenRect = Screen.Bounds;
        // This centers the client size on the screen. On a 1920x1080 screen with a 400x200 client
        // size, the location becomes (960-200, 540-100) = (760, 440).
        Location = new Point((int)screenRect.MiddleX - (ClientSize.Width / 2), (int)screenRect.MiddleY - (ClientSize.Height / 2));
      }
        
      Notification = notification;
      Closing += (object modal, CancelEventArgs eventArgs) =>
      {
        // Every close, whether from the Cancel button, Escape or the window frame, reports Closed
        // unless SilentClose is in progress.
        if (!_silentClose)
          Notification.ButtonClicked?.Invoke(Rhino.Runtime.Notifications.ButtonType.Closed);
        _silentClose = false;
      };

      if (Rhino.Runtime.HostUtils.RunningOnWindows)
      {
        // On Windows only, the caret in Rhino's command window is reactivated after the dialog
        // closes.
        Closed += (sender, args) => UnsafeNativeMethods.CRhinoApp_ActivateCommandWindowCaret();
      }
        
      _cancelButton = new Button();
      // Cancel only closes the dialog, so the callback learns of it through the Closing handler as
      // Closed. As AbortButton, it is also the Escape target.
      _cancelButton.Click += (sender, e) => Close();
      AbortButton = _cancelButton;

      _confirmButton = new Button();
      // Confirm and Alternate do not close the dialog themselves. Closing is left to the callback
      // or to the user.
      _confirmButton.Click += (sender, e) => Notification.ButtonClicked?.Invoke(Rhino.Runtime.Notifications.ButtonType.Confirm);

      _alternateButton = new Button();
      _alternateButton.Click += (sender, e) => Notification.ButtonClicked?.Invoke(Rhino.Runtime.Notifications.ButtonType.Alternate);

      _messageLabel = new Label();
      _imageView = new ImageView()
      {
        Height = 64,
        Width = 64
      };
      // This first refresh sets button visibility and texts before the layout is built.
      _refreshView();
      PropertyChangedEventHandler onNotificationChanged = (sender, e) => _refreshView();
      Shown += (sender, e) =>
      {
        // Removing the handler before adding it keeps exactly one subscription even if Shown fires
        // more than once. The refresh then picks up changes made while the dialog was not
        // subscribed.
        notification.PropertyChanged -= onNotificationChanged;
        notification.PropertyChanged += onNotificationChanged;
        _refreshView();
      };
      Closed += (sender, e) => notification.PropertyChanged -= onNotificationChanged;

      Button okButton;
      Button cancelButton;
      // Only the order of the last two buttons changes. On Mac the row reads cancel then confirm;
      // elsewhere it reads confirm then cancel.
      if (Application.Instance.Platform.IsMac)
      {
        okButton = _cancelButton;
        cancelButton = _confirmButton;
      }
      else
      {
        okButton = _confirmButton;
        cancelButton = _cancelButton;
      }

      // The null items are spacers: the first pushes the content toward the bottom, and the one in
      // the button row pushes the alternate button left and the other two right. The message
      // column is 360 wide, and a height of -1 leaves its height automatic.
      Content = new StackLayout
      {
        Orientation = Orientation.Vertical,
        Padding = new Padding(10),
        Spacing = 10,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Items =
        {
          null,
          new StackLayout
          {
            Orientation = Orientation.Horizontal,
            Spacing = 10,
            Items =
            {
              new StackLayoutItem(_imageView, VerticalAlignment.Top, false),
              new StackLayout
              {
                Orientation = Orientation.Vertical,
                Padding = new Padding(10),
                Spacing = 10,
                ClientSize = new Size(360, -1),
                HorizontalContentAlignment = HorizontalAlignment.Stretch,
                Items =
                {
                  _messageLabel,
                }
              },
            }
          },
          new StackLayout
          {
            Orientation = Orientation.Horizontal,
            Spacing = 10,

            Items =
            {
              _alternateButton,
              null,
              okButton,
              cancelButton,
            }
          }
        }
      };
    }

    /// <summary>
    /// Closes the dialog without triggering the ButtonClick callback. 
    /// </summary>
    public void SilentClose()
    {
      // The flag must be set before Close so that the Closing handler sees it and skips the
      // callback.
      _silentClose = true;
      try
      {
        this.Close();
      }
      catch (InvalidOperationException) { } // This may already be closed. 
    }
  }
}
