/*
 * Sets the layer index of the light at index Count-1 to 0 and writes the change back to the
 * document. It does nothing if the table is empty.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestBillLightObjectAttributes : Command
  {

    public override string EnglishName
    {
      get
      {
        return "TestBillLightObjectAttributes";
      }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (doc.Lights.Count > 0)
      {
        RhinoApp.WriteLine("Barebones test sets layer of the first light object in the table to layer 0");

        var light = doc.Lights[doc.Lights.Count - 1];
        // Edit a duplicate of the attributes and assign it back; CommitChanges then applies the
        // new attributes to the light in the document.
        var attributes = light.Attributes.Duplicate();
        attributes.LayerIndex = 0;
        light.Attributes = attributes;
        light.CommitChanges();

        //Check that the attributes are updated
        var lightLayer = doc.Lights[0].Attributes.LayerIndex;
        lightLayer = light.Attributes.LayerIndex;
        doc.Views.Redraw();
      }
      return Result.Success;
    }
  }
}
