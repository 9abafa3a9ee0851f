// Stand-in for the host's viewport text box: a text the user edits and commits.
namespace Rhino.UI
{
  public class UserInterfaceTextBox : UserInterfaceControl
  {
    public UserInterfaceTextBox() : this(string.Empty) { }
    public UserInterfaceTextBox(string text) { Text = text; }
    public string Text { get; set; }
    /// <summary>The grey hint shown while the text is empty.</summary>
    public string PlaceholderText { get; set; }
    /// <summary>Called when the edit is committed (Enter, or the focus leaving the box).</summary>
    protected virtual void OnTextCommitted() { }
    /// <summary>Types the text into the box and commits it, as the user would.</summary>
    public void PerformTextEntry(string text)
    {
      HasKeyboardFocus = true;
      Text = text;
      HasKeyboardFocus = false;
      OnTextCommitted();
    }
  }
}
