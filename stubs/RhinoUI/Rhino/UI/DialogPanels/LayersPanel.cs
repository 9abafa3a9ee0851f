// Stand-in for the host's layers dock panel: the names of the document's layers, one per row.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Eto.Forms;

namespace Rhino.UI.DialogPanels
{
  [Guid("3610bf83-047d-4f7f-93fd-163ea305b493")]
  public class LayersPanel : Panel
  {
    /// <summary>The id of the host's layers panel (PanelIds.Layers).</summary>
    public static Guid PanelId => PanelIds.Layers;

    public LayersPanel(uint documentSerialNumber)
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      var list = new ListBox();
      if (doc != null)
        foreach (var layer in doc.Layers.Where(l => !l.IsDeleted))
          list.Items.Add(layer.FullPath);
      Content = list;
    }
  }
}
