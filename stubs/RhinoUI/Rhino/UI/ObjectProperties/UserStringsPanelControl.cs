// Stand-in for the host's Document User Text panel: a grid of the document's user text (key, value), filled when it is shown.
using System;
using Eto.Forms;

namespace Rhino.UI.ObjectProperties
{
  [System.Runtime.InteropServices.Guid("3A1D5E56-7C0B-4F63-9E0B-5B7A6E2C1D44")]
  public class UserStringsPanelControl : Panel, IPanel
  {
    readonly uint m_document_serial_number;
    readonly GridView m_grid = new GridView
    {
      Columns =
      {
        new GridColumn { HeaderText = "Key", DataCell = new TextBoxCell(0) },
        new GridColumn { HeaderText = "Value", DataCell = new TextBoxCell(1) }
      }
    };

    /// <summary>The panel's id, as it is registered.</summary>
    public static Guid PanelId => new Guid("3A1D5E56-7C0B-4F63-9E0B-5B7A6E2C1D44");

    public UserStringsPanelControl(uint documentSerialNumber)
    {
      m_document_serial_number = documentSerialNumber;
      Content = m_grid;
    }

    /// <summary>The rows shown: the document's user text.</summary>
    public GridView Grid => m_grid;

    public void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      var rows = new System.Collections.Generic.List<GridItem>();
      var doc = RhinoDoc.FromRuntimeSerialNumber(m_document_serial_number);
      if (doc != null)
        for (int i = 0; i < doc.Strings.Count; i++)
          rows.Add(new GridItem(doc.Strings.GetKey(i), doc.Strings.GetValue(i)));
      m_grid.DataStore = rows;
    }
    public void PanelHidden(uint documentSerialNumber, ShowPanelReason reason) { }
    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument) { }
  }
}
