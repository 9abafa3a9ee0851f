// Stand-in for the host's handle on one toolbar of a loaded toolbar file.
using System;
using Rhino.UI.Internal.TabPanels.IO;
using Rhino.UI.Internal.TabPanels.IO.Structures;

namespace Rhino.UI.Internal.TabPanels
{
  public class ToolBarController
  {
    public ToolBarController(RuiFile file, NewToolBar toolbar) { File = file; ToolBar = toolbar; }
    public RuiFile File { get; }
    public NewToolBar ToolBar { get; }
    public Guid FileId => File.Id;
    public Guid Id => ToolBar.Id;
    /// <summary>"alias.name", as scripts name the toolbar.</summary>
    public string NameWithAlias => File.Alias + "." + ToolBar.Name.GetText();
    public override string ToString() { return NameWithAlias; }
  }
}
