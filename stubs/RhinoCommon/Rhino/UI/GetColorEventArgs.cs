// Stand-in for the host's colour request passed to a custom colour dialog (Dialogs.SetCustomColorDialog).
using System;
using System.Drawing;

namespace Rhino.UI
{
  public class GetColorEventArgs : EventArgs
  {
    internal GetColorEventArgs(Color inputColor, string title)
    {
      InputColor = inputColor;
      Title = title;
    }

    /// <summary>The colour the request starts from.</summary>
    public Color InputColor { get; }
    /// <summary>The dialog's title (null for the default one).</summary>
    public string Title { get; }
    /// <summary>The colour chosen; left empty when the dialog is cancelled.</summary>
    public Color SelectedColor { get; set; } = Color.Empty;
  }
}
