using System;
using System.Reflection;
using Eto.Forms;
using RhinoCodeEditor.Commands;
using RhinoCodeEditor.Controls;

namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// An editor command: its id and key binding come from its CommandId attribute; the editor it is
/// attached to runs it (ExecuteWith) and tells it when the state or options of its scopes change,
/// so it can update its Enabled and Highlighted flags.
/// </summary>
public abstract class BaseCommand
{
  bool _enabled = true;
  bool _highlighted;
  string _title;

  #region Properties

  public string Id { get; }
  public Keys Keys { get; }
  public bool Hidden { get; }

  public string Title
  {
    get => _title;
    set { _title = value; Changed?.Invoke(this, EventArgs.Empty); }
  }

  public string Description { get; set; }

  /// <summary>
  /// The tooltip; the description when not set.
  /// </summary>
  public string ToolTip
  {
    get => m_toolTip ?? Description;
    set { m_toolTip = value; Changed?.Invoke(this, EventArgs.Empty); }
  }
  string m_toolTip;

  public bool Enabled
  {
    get => _enabled;
    set { if (_enabled != value) { _enabled = value; Changed?.Invoke(this, EventArgs.Empty); } }
  }

  public bool Highlighted
  {
    get => _highlighted;
    set { if (_highlighted != value) { _highlighted = value; Changed?.Invoke(this, EventArgs.Empty); } }
  }

  public virtual OptionsScope OptionsScope { get; } = OptionsScope.None;
  public virtual StateScope StateScope { get; } = StateScope.AnyEditor;

  /// <summary>
  /// The editor this command is attached to.
  /// </summary>
  public RCE Editor { get; private set; }

  /// <summary>
  /// A command bound in place of this one runs instead of it.
  /// </summary>
  public BaseCommand BoundCommand { get; set; }
  public bool HasBoundCommand => BoundCommand is not null;

  public event EventHandler Changed;

  #endregion Properties

  protected BaseCommand()
  {
    if (GetType().GetCustomAttribute<Attributes.CommandIdAttribute>() is { } attr)
    {
      Id = attr.Id;
      Keys = attr.Keys;
      Hidden = attr.Hidden;
    }
  }

  protected BaseCommand(string id, Keys keys = Keys.None)
  {
    Id = id;
    Keys = keys;
  }

  #region Methods

  public void Attach(RCE rce)
  {
    Editor = rce;
    UpdateState(rce);
    UpdateOptions(rce);
  }

  /// <summary>
  /// Runs the command on its editor when it is enabled.
  /// </summary>
  public void Execute()
  {
    if (Editor is null)
      return;

    UpdateState(Editor);
    if (!Enabled)
      return;

    ExecuteWith(Editor);
  }

  public abstract void ExecuteWith(RCE rce);

  public virtual void ExecuteWithArgs(RCE rce, CommandArgs args) => ExecuteWith(rce);

  public virtual void UpdateState(RCE rce) { }

  public virtual void UpdateOptions(RCE rce) { }

  /// <summary>
  /// A button that runs this command and follows its title, tooltip and flags.
  /// </summary>
  public CommandButton CreateButton(bool compact = false) => new CommandButton(this, compact);

  public override string ToString() => Id;

  #endregion Methods
}
