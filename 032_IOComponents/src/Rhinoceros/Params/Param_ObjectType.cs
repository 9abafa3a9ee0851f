/*
 * Offers a fixed value-list picker of Rhino object types. Each item pairs a display name with the
 * matching ObjectType enum member name wrapped in double quotes, so the emitted value is a quoted
 * name string rather than the enum's number.
 */
using Rhino.DocObjects;
using Grasshopper.Kernel.Special;
using System;
using Grasshopper.Kernel;

namespace IOComponents.Rhinoceros.Params
{
    public class Param_ObjectType : GH_ValueList
    {
        public override Guid ComponentGuid => new Guid("670B62EE-CB5D-40F1-AEB8-DD9A3CC9CD60");

        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;

        public Param_ObjectType()
        {
            Category = "Rhino";
            SubCategory = "Objects";

            Name = "Object Type";
            NickName = "OT";
            Description = "Picker for object type values";

            // Clear runs first so the list holds only the thirteen entries added below, in this
            // order.
            ListItems.Clear();
            // Several display names differ from the enum names they emit: Block gives
            // InstanceReference, Point Cloud gives PointSet and Dot gives TextDot.
            ListItems.Add(new GH_ValueListItem("Block", $"\"{ObjectType.InstanceReference}\""));
            ListItems.Add(new GH_ValueListItem("Point", $"\"{ObjectType.Point}\""));
            ListItems.Add(new GH_ValueListItem("Point Cloud", $"\"{ObjectType.PointSet}\""));
            ListItems.Add(new GH_ValueListItem("Curve", $"\"{ObjectType.Curve}\""));
            ListItems.Add(new GH_ValueListItem("Surface", $"\"{ObjectType.Surface}\""));
            ListItems.Add(new GH_ValueListItem("Extrusion", $"\"{ObjectType.Extrusion}\""));
            ListItems.Add(new GH_ValueListItem("Brep", $"\"{ObjectType.Brep}\""));
            ListItems.Add(new GH_ValueListItem("SubD", $"\"{ObjectType.SubD}\""));
            ListItems.Add(new GH_ValueListItem("Mesh", $"\"{ObjectType.Mesh}\""));
            ListItems.Add(new GH_ValueListItem("Dot", $"\"{ObjectType.TextDot}\""));
            ListItems.Add(new GH_ValueListItem("Hatch", $"\"{ObjectType.Hatch}\""));
            ListItems.Add(new GH_ValueListItem("Annotation", $"\"{ObjectType.Annotation}\""));
            ListItems.Add(new GH_ValueListItem("Clip Plane", $"\"{ObjectType.ClipPlane}\""));
        }
    }
}
