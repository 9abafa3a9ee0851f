// Headless Eto platform: what HeadlessPlatform.Showing tells about a window, dialog or message box
// being shown, and the result the code driving it chooses.
using System;

namespace Eto.Headless
{
  public class ShowingEventArgs : EventArgs
  {
    public ShowingEventArgs(HeadlessHandler handler, bool modal)
    {
      Handler = handler;
      Modal = modal;
    }

    public HeadlessHandler Handler { get; }

    /// <summary>The window or dialog shown; null for a message box.</summary>
    public Widget Widget => Handler.Widget;

    public bool Modal { get; }

    /// <summary>A message box's text, or a window's title.</summary>
    public string Text => (string)Handler.Get(Widget == null ? "Text" : "Title", typeof(string));

    /// <summary>The DialogResult a message box or common dialog answers (set it to choose another).</summary>
    public object Result { get; set; }
  }
}
