/*
 * Wraps a text box and a clear button in one pixel layout, and raises SearchTermChanged only once
 * typing pauses. Each text change restarts a timer, and when the timer elapses the event is raised
 * on the UI thread. Setting SearchTerm from code raises the event at once, without going through
 * the timer. The clear button is shown only while the text holds more than whitespace.
 */
using Eto.Drawing;
using RhinoCodeEditor.Controls;
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Controls;

using System.Timers;
using Eto.Forms;
using RhinoCodeEditor.Editor.Commands;

class SearchBox : BasePixelLayout, IStyledControl
{
  private readonly FlatTextBox _textBox = new() { PlaceholderText = Localization.LocalizeString("Search", 646) };

  public string SearchTerm
  {
    get { return _textBox.Text; }
    set
    {
      // The handler is detached so that a set from code does not also restart the timer, which
      // would raise the event a second time once the interval passes.
      _textBox.TextChanged -= OnTextChanged;
      _textBox.Text = value ?? string.Empty;
      OnSearchTermChanged();
      _textBox.TextChanged += OnTextChanged;
    }
  }

  public Padding Padding
  {
    get
    {
      return _textBox.Padding;
    }
    set
    {
      _textBox.Padding = value;
    }
  }

  public StyleScope StyleScope { get; protected set; } = StyleScope.Theme;


  public event SearchBoxHandler SearchTermChanged;

  private readonly System.Timers.Timer _triggerTimer;
  private readonly BaseCommand _clearCommand;
  private readonly CommandButton _clearCommandButton;

  public SearchBox(BaseCommand clearCommand, double interval = 500d)
  {
    _clearCommand = clearCommand;
    // Elapsed stops the timer itself, so each pause in typing produces one event even though the
    // timer would otherwise repeat.
    _triggerTimer = new System.Timers.Timer(interval);
    _triggerTimer.Elapsed += OnDelayedSearchElapsed;

    _clearCommandButton = _clearCommand.CreateButton(true);
    _clearCommandButton.Visible = false;

    // Both children start at the origin, and OnSizeChanged later moves the button to the right
    // edge.
    Add(_textBox, 0, 0);
    Add(_clearCommandButton, 0, 0);

    _textBox.TextChanged += OnTextChanged;
  }

  public virtual void UpdateStyle(RCE rce)
  {
    UpdateTheme();

    _textBox.UpdateTheme();
    _clearCommandButton.UpdateTheme();
  }

  public override void Focus()
  {
    base.Focus();
    _textBox.Focus();
  }

  public void Clear()
  {
    // This goes through TextChanged, so clearing takes the delayed path like typing does.
    _textBox.Text = string.Empty;
  }

  protected override void OnSizeChanged(EventArgs e)
  {
    base.OnSizeChanged(e);
    _textBox.Size = Size;

    if (_clearCommandButton.Image is null)
      return;

    const int contButtonWidth = 20;
    // For example, a 200x24 box with a 16-pixel image puts the button at x = 180 and y = 4.
    var x = Size.Width - contButtonWidth;
    var y = (Size.Height - _clearCommandButton.Image.Height) / 2;
    Move(_clearCommandButton, x, y);
  }

  private void OnTextChanged(object sender, EventArgs e)
  {
    if (_triggerTimer is not null)
    {
      // Stopping and then starting restarts the countdown, so only the last keystroke within the
      // interval leads to a search.
      _triggerTimer.Stop();
      _triggerTimer.Start();
    }

    _clearCommandButton.Visible = !string.IsNullOrWhiteSpace(_textBox.Text);
  }

  private void OnDelayedSearchElapsed(object sender, ElapsedEventArgs e)
  {
    _triggerTimer.Stop();
    // Elapsed runs on a thread-pool thread, so the event is marshalled to the UI thread before
    // listeners can touch controls.
    Application.Instance.Invoke(() =>
    {
      OnSearchTermChanged();
    });
  }

  private void OnSearchTermChanged()
  {
    _clearCommandButton.Visible = !string.IsNullOrWhiteSpace(_textBox.Text);
    SearchTermChanged?.Invoke(this, SearchTerm);
  }
}
