// Stand-in for the host's list of loaded toolbar files, with the one picked.
using System.Collections.Generic;
using System.Linq;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.Internal.TabPanels
{
  public class ToolBarFilesViewModel : ViewModel
  {
    ToolBarFilesViewModelItem m_selected;

    /// <param name="onlyFilesWithRuiFile">Leave out files held only in memory (with no file on disk).</param>
    public ToolBarFilesViewModel(bool onlyFilesWithRuiFile)
    {
      Files = RuiCache.GlobalInstance.Files
        .Where(f => !onlyFilesWithRuiFile || !string.IsNullOrEmpty(f.FilePath))
        .Select(f => new ToolBarFilesViewModelItem(new ToolBarFileController(f)))
        .ToList();
    }

    public IList<ToolBarFilesViewModelItem> Files { get; }

    public ToolBarFilesViewModelItem SelectedFile
    {
      get => m_selected;
      set => SetProperty(value, ref m_selected);
    }
  }
}
