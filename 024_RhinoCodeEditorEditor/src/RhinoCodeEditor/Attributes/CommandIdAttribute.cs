using System;
using Eto.Forms;

namespace RhinoCodeEditor.Attributes;

/// <summary>
/// Names an editor command: its id (e.g. "editor.toggleConsole"), the id of the command it stands
/// in the group of, its key binding, whether it is hidden from the command lists, and whether its
/// key binding can be changed.
/// </summary>
[AttributeUsage(AttributeTargets.Class, Inherited = false)]
public sealed class CommandIdAttribute : Attribute
{
  public string Id { get; }
  public string GroupId { get; }
  public Keys Keys { get; }
  public bool Hidden { get; }
  public bool Bindable { get; }

  public CommandIdAttribute(string id, string groupId = null, Keys keys = Keys.None, bool hidden = false, bool bindable = true)
  {
    Id = id;
    GroupId = groupId;
    Keys = keys;
    Hidden = hidden;
    Bindable = bindable;
  }
}
