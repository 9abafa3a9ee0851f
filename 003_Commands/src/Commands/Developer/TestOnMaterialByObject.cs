/*
 * Asks the user for one object, adds a new red material to the document and assigns it to that
 * object. It then redraws the views.
 */
using System.Drawing;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.ScriptRunner)]
    public class TestOnMaterialByObject : Command
    {
        public override string EnglishName
        {
            get { return "TestOnMaterialByObject"; }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            Result rc;
            ObjRef obj_ref;
            // Any non-success pick result, such as a cancel, is returned unchanged.
            rc = RhinoGet.GetOneObject("Select renderable object", false, ObjectType.AnyObject, out obj_ref);
            if (rc != Result.Success)
                return rc;

            // Add new material
            Material material = new Material { DiffuseColor = Color.Red };
            var index = doc.Materials.Add(material);
            // A negative index from Materials.Add means the material was not added.
            if (index < 0)
                return Result.Failure;

            var rhobj = obj_ref.Object();
            if (null == rhobj)
                return Result.Failure;

            // The attributes are edited on a copy and written back through ModifyAttributes.
            var attributes = rhobj.Attributes.Duplicate();
            attributes.MaterialIndex = index;
            // Setting MaterialFromObject makes the object use its own MaterialIndex. Without it,
            // the new index is ignored while the object takes its material from its layer or
            // parent.
            attributes.MaterialSource = ObjectMaterialSource.MaterialFromObject;
            doc.Objects.ModifyAttributes(obj_ref, attributes, false);

            doc.Views.Redraw();

            return Result.Success;
        }
    }
}
