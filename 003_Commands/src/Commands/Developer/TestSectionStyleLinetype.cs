/*
 * Hidden command that asks the user to pick one object, builds a section style whose boundary
 * linetype has two segments of length 5.0, sets it as the custom section style of that object's
 * layer, and redraws the views.
 */
using Rhino;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using System;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class TestSectionStyleLinetype : Command
    {
        public override string EnglishName => "TestSectionStyleLinetype";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var rc = RhinoGet.GetOneObject("pick object",
                                   false,
                                   ObjectType.AnyObject,
                                   out var objRef);
            // A cancelled or failed pick is passed back unchanged, so no layer is touched.
            if (rc != Result.Success)
                return rc;

            RhinoObject ro = objRef.Object();
            Layer layer = doc.Layers[ro.Attributes.LayerIndex];

            var sect = new SectionStyle();
            var lt = new Linetype();
            lt.SetSegments(new double[] { 5.0, 5.0 });
            sect.SetBoundaryLinetype(lt);

            layer.SetCustomSectionStyle(sect);
            // Writes the edited layer settings back into the document's layer table, matched by
            // the layer's Id.
            doc.Layers.Modify(layer, layer.Id, false);

            doc.Views.Redraw();
            return Result.Success;
        }
    }
}
