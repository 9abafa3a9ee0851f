/*
 * Selects each active block instance whose transform mirrors its definition and reports how many
 * were selected. The selection is cleared first, so afterward only mirrored instances are
 * selected. TransformHelper.IsMirror decides for each instance.
 */
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;
using Rhino.UI.ObjectManager;

namespace Commands.Commands.Developer
{
  public class SelMirroredBlocksCommand : Command
  {
    public override string EnglishName { get { return LOC.COMMANDNAME("SelMirroredBlocks"); } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Clear selection
      doc.Objects.UnselectAll();

      // Get a list of block instances.
      List<Rhino.DocObjects.InstanceObject> instanceObjects = doc.Objects.GetObjectsByType<InstanceObject>(new ObjectEnumeratorSettings { ActiveObjects = true }).ToArray().ToList();
      int rc = 0;
      foreach (Rhino.DocObjects.InstanceObject iobj in instanceObjects)
      {
        // Determine if the transform mirrored the block.
        var xform = new TransformHelper(iobj.InstanceXform);
        if (xform.IsMirror)
        {
          var rhobj = new ObjRef(iobj);
          // An instance is counted only when Select reports success, so the printed total matches
          // what was actually selected.
          if (doc.Objects.Select(rhobj))
            rc++;
        }
      }

      doc.Views.Redraw();
      RhinoApp.WriteLine(Localization.LocalizeString("{0} mirrored blocks selected.", 2484), rc);

      return Result.Success;
    }
  }
}
