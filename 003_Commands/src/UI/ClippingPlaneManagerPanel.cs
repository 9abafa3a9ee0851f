using System;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;

namespace Commands.UI
{
  /// <summary>
  /// The Clipping Planes dock panel: one row per clipping plane of its document, with the plane's
  /// name, read each time the panel is shown.
  /// </summary>
  [System.Runtime.InteropServices.Guid("2C6E4B1A-7D3F-4E8B-9A05-5F1D2B7C9E64")]
  public class ClippingPlaneManagerPanel : Panel, Rhino.UI.IPanel
  {
    private readonly uint m_document_serial;
    private readonly ListBox m_list = new ListBox();

    public ClippingPlaneManagerPanel(uint documentSerial)
    {
      m_document_serial = documentSerial;
      Content = m_list;
      FillList();
    }

    public static Guid PanelId => typeof(ClippingPlaneManagerPanel).GUID;

    private void FillList()
    {
      m_list.Items.Clear();
      var doc = RhinoDoc.FromRuntimeSerialNumber(m_document_serial);
      if (doc == null)
        return;
      foreach (var plane in doc.Objects.OfType<ClippingPlaneObject>().Where(o => !o.IsDeleted))
        m_list.Items.Add(string.IsNullOrEmpty(plane.Attributes.Name) ? plane.Id.ToString() : plane.Attributes.Name);
    }

    public void PanelShown(uint documentSerialNumber, Rhino.UI.ShowPanelReason reason) { FillList(); }
    public void PanelHidden(uint documentSerialNumber, Rhino.UI.ShowPanelReason reason) { }
    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument) { }
  }
}
