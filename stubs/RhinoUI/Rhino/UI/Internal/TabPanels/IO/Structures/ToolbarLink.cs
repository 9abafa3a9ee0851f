// Stand-in for a toolbar button's link: the toolbar of the same file the button opens.
using System;

namespace Rhino.UI.Internal.TabPanels.IO.Structures
{
  public class ToolbarLink
  {
    readonly RuiFile m_file;
    public ToolbarLink(RuiFile file, Guid id) { m_file = file; Id = id; }
    public Guid Id { get; }
    public bool IsEmpty() { return Id == Guid.Empty; }
    public bool TryGetToolbar(out NewToolBar toolbar)
    {
      toolbar = IsEmpty() || m_file == null ? null : m_file.Toolbars.Find(t => t.Id == Id);
      return toolbar != null;
    }
  }
}
