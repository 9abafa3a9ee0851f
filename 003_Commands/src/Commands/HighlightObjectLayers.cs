/*
 * Asks for one or more objects, collects the distinct layer indices they sit on, and highlights
 * layers in the Layers panel, opening the panel first if it is hidden. The count reported comes
 * from the picked objects, while the layers actually selected come from a native helper that fills
 * an integer array.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.Runtime.InteropWrappers;
using System;
using System.Collections.Generic;
using Rhino.UI;

namespace Commands.Commands
{
  public class HighlightObjectLayers : Command
  {
    public override string EnglishName => LOC.COMMANDNAME(nameof(HighlightObjectLayers));
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select layer objects", 2364));
      go.SubObjectSelect = false;
      go.GetMultiple(1, 0);
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      // A set drops duplicates, so three objects on two layers give a count of 2.
      var set = new SortedSet<int>();
      foreach (var objref in go.Objects())
      {
        var rhinoObject = objref.Object();
        if (rhinoObject == null)
          return Result.Failure;
        set.Add(rhinoObject.Attributes.LayerIndex);
      }

      int layer_count = set.Count;
      if (layer_count == 0)
        return Result.Nothing;
      if (!Panels.IsPanelVisible(PanelIds.Layers, true))
        Panels.OpenPanel(PanelIds.Layers, true);
      using(var arr = new SimpleArrayInt())
      {
        var ptr = arr.NonConstPointer();
        // Only a positive return leads to selecting the layer indices written into the array.
        if ( UnsafeNativeMethods.CRhinoLayerUtilities_ExpandSelectObjectlayers(doc.RuntimeSerialNumber, ptr) > 0 )
          doc.Layers.Select( arr.ToArray(), true );
      }

      if (1 == layer_count )
        RhinoApp.WriteLine( Localization.LocalizeString("1 layer highlighted.", 2365) );
      else
        RhinoApp.WriteLine( Localization.LocalizeString("{0} layers highlighted.", 2366), layer_count );

      return Result.Success;
    }
  }
}
