// Stand-in for the host's command begin/end event data.
using System;

namespace Rhino.Commands
{
  public class CommandEventArgs : EventArgs
  {
    internal CommandEventArgs(Command command, RhinoDoc doc, Result result) { m_command = command; Document = doc; CommandResult = result; }
    readonly Command m_command;
    public Guid CommandId => m_command?.Id ?? Guid.Empty;
    public string CommandEnglishName => m_command?.EnglishName;
    public string CommandLocalName => m_command?.LocalName;
    public string CommandPluginName => m_command?.PlugIn?.Name;
    public Result CommandResult { get; }
    public RhinoDoc Document { get; }
    public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public uint DocumentRuntimeSerialNumber => DocumentSerialNumber;
  }
}
