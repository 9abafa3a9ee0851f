// Stand-in for the toolbar groups of a toolbar file as the host's public toolbar file API gives them, by group id.
using System;
using System.Collections.Generic;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.RuiIo
{
  public class RuiToolBarGroups
  {
    readonly RuiFile m_file;
    internal RuiToolBarGroups(RuiFile file) { m_file = file; }

    /// <summary>The file's groups as they are now, by id.</summary>
    public IDictionary<Guid, RuiToolBarGroup> Collection
    {
      get
      {
        var groups = new Dictionary<Guid, RuiToolBarGroup>();
        foreach (var group in m_file.Groups)
          groups[group.Id] = new RuiToolBarGroup(group);
        return groups;
      }
    }
  }
}
