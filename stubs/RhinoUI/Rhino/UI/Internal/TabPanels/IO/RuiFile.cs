// Stand-in for a toolbar file (RUI) loaded by the host: its toolbars, macros and menus, and the file it was read from.
using System;
using System.Collections.Generic;
using Rhino.UI.Internal.TabPanels.IO.Structures;

namespace Rhino.UI.Internal.TabPanels.IO
{
  public class RuiFile
  {
    public RuiFile(Guid id, string filePath)
    {
      Id = id;
      FilePath = filePath ?? string.Empty;
    }
    public Guid Id { get; }
    /// <summary>The file it was read from and is saved to; empty for a file held only in memory.</summary>
    public string FilePath { get; internal set; }
    /// <summary>The short name scripts use for the file.</summary>
    public string Alias { get; set; } = string.Empty;
    public LocalizedText Name { get; set; } = new LocalizedText(null);
    public List<ToolbarMacro> Macros { get; } = new List<ToolbarMacro>();
    public List<NewToolBar> Toolbars { get; } = new List<NewToolBar>();
    public List<RuiMenu> Menus { get; } = new List<RuiMenu>();
    public List<RuiToolBarGroup> Groups { get; } = new List<RuiToolBarGroup>();
    /// <summary>The groups as the public toolbar file API gives them.</summary>
    public Rhino.UI.RuiIo.RuiToolBarGroups ToolBarGroups => new Rhino.UI.RuiIo.RuiToolBarGroups(this);
    /// <summary>Brings the shown toolbars and menus up to the file's content: the stand-in draws no toolbars.</summary>
    public void SyncRuiFile() { }
    /// <summary>Writes the file's content to the path; throws when it can't.</summary>
    public void Write(string path) { new RuiFileSerializer(this).Write(path); }
    public override string ToString() { return string.IsNullOrEmpty(Alias) ? Name.GetText() : Alias; }
  }
}
