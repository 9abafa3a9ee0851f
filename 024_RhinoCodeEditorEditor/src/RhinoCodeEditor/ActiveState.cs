using System;
using Rhino.Runtime.Code.Text;

namespace RhinoCodeEditor;

/// <summary>
/// The editor's state: what it is doing, the code being edited, the notification shown and the
/// search run on the active code. Each change tells the editor the scope that changed.
/// </summary>
public sealed class ActiveState
{
  EditorState _state = EditorState.Unloaded;
  CodeEditor _activeCode;
  TextSearchCriteria _searchCriteria;

  public event Action<StateScope> Changed;

  public EditorState CurrentState
  {
    get => _state;
    set { if (_state != value) { _state = value; Changed?.Invoke(StateScope.CurrentStateChange); } }
  }

  public CodeEditor ActiveCode
  {
    get => _activeCode;
    set { if (!ReferenceEquals(_activeCode, value)) { _activeCode = value; Changed?.Invoke(StateScope.ActiveCodeChange); } }
  }

  public string Notification { get; private set; }
  public bool NotificationIsError { get; private set; }
  public bool HasNotification => !string.IsNullOrEmpty(Notification);

  public void Notify(string message, bool error = false)
  {
    Notification = message;
    NotificationIsError = error;
    Changed?.Invoke(StateScope.CurrentStateChange);
  }

  public void DismissNotification()
  {
    if (!HasNotification)
      return;
    Notification = null;
    NotificationIsError = false;
    Changed?.Invoke(StateScope.CurrentStateChange);
  }

  /// <summary>
  /// Setting the criteria searches the active code for them.
  /// </summary>
  public TextSearchCriteria ActiveSearchCriteria
  {
    get => _searchCriteria;
    set
    {
      _searchCriteria = value;
      _activeCode?.Find(value);
    }
  }

  internal void RaiseChanged(StateScope scope) => Changed?.Invoke(scope);
}
