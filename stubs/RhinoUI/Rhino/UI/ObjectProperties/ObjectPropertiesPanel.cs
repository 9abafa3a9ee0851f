// Stand-in for the host's object properties panel: a row per selected object with its kind, name and layer.
using System.Linq;
using Eto.Forms;
using Rhino.DocObjects;

namespace Rhino.UI.ObjectProperties
{
  public class ObjectPropertiesPanel : Panel
  {
    public ObjectPropertiesPanel(uint documentSerialNumber, RhinoObject[] selectedObjects)
    {
      UpdateSelectedObjects(documentSerialNumber, selectedObjects);
    }

    public uint DocumentSerialNumber { get; private set; }
    public RhinoObject[] SelectedObjects { get; private set; }

    /// <summary>Shows the properties of the given objects of the document.</summary>
    public void UpdateSelectedObjects(uint documentSerialNumber, RhinoObject[] selectedObjects)
    {
      DocumentSerialNumber = documentSerialNumber;
      SelectedObjects = selectedObjects ?? new RhinoObject[0];
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      var table = new TableLayout { Spacing = new Eto.Drawing.Size(8, 4) };
      foreach (var obj in SelectedObjects.Where(o => o != null))
      {
        var layer = doc?.Layers.FindIndex(obj.Attributes.LayerIndex);
        table.Rows.Add(new TableRow(new Label { Text = obj.ShortDescription(false) }, new Label { Text = obj.Attributes.Name ?? "" }, new Label { Text = layer?.FullPath ?? "" }));
      }
      table.Rows.Add(null);
      Content = table;
    }
  }
}
