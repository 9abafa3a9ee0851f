// Stand-in for the host's handle on one macro of a loaded toolbar file.
using System;
using Rhino.UI.Internal.TabPanels.IO;
using Rhino.UI.Internal.TabPanels.IO.Structures;

namespace Rhino.UI.Internal.TabPanels
{
  public class MacroController
  {
    public MacroController(RuiFile file, ToolbarMacro macro) { File = file; Macro = macro; }
    public RuiFile File { get; }
    public ToolbarMacro Macro { get; }
    public Guid FileId => File.Id;
    public Guid Id => Macro.Id;
    public override string ToString()
    {
      var text = Macro.GetMenuText();
      return File.Alias + "." + (string.IsNullOrEmpty(text) ? Macro.Script : text);
    }
  }
}
