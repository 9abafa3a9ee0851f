/*
 * A command dialog whose content is an object properties panel, created on first use and then
 * given each new document serial and object selection.
 */
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI.Forms;
using Rhino.UI.ObjectProperties;

namespace Commands.Commands.Developer
{
  class OppDialog : CommandDialog
  {
    public ObjectPropertiesPanel OppPanel { get; set; }
    public OppDialog(uint docSerial, RhinoObject[] selectedObjects)
    {
      UpdateObjects(docSerial, selectedObjects);
    }

    public void UpdateObjects(uint docSerial, RhinoObject[] selectedObjects)
    {
      if (OppPanel == null)
      {
        OppPanel = new ObjectPropertiesPanel(docSerial, selectedObjects);
        Content = OppPanel;
      }

      // Runs on every call, including the first, so a freshly made panel also receives the
      // selection.
      OppPanel.UpdateSelectedObjects(docSerial, selectedObjects);
    }
  }
}
