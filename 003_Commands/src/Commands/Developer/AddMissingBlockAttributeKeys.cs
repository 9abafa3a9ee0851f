/*
 * A hidden command fills in missing attribute keys on picked block instances. For each instance it
 * reads the attribute fields of the instance's definition. Any field key with no user string on
 * the instance is added, using the key itself as the value, and written back through the document.
 * It reports how many keys it added and how many blank keys it found.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class AddMissingBlockAttributeKeys : Command
    {
        public override string EnglishName => "AddMissingBlockAttributeKeys";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var rc = RhinoGet.GetMultipleObjects(LOC.STR("Select block instances to fix", this), false, ObjectType.InstanceReference, out ObjRef[] objrefs);
            if (rc != Result.Success)
                return rc;

            int counter = 0;
            int blankCounter = 0;
            foreach (var objref in objrefs)
            {
                // The selection already filters for instance references, but this cast guard still
                // skips anything that is not an InstanceObject.
                var iref = objref.Object() as InstanceObject;
                if (null == iref)
                    continue;

                var fields = TextFields.GetInstanceAttributeFields(iref.InstanceDefinition);
                foreach (var field in fields)
                {
                    if (string.IsNullOrEmpty(field.Key))
                    {
                        blankCounter++;
                        continue;
                    }
                    // A null result means the key is absent. A key that exists with an empty value
                    // is not null, so it is left alone.
                    var value = iref.Attributes.GetUserString(field.Key);
                    if (null == value)
                    {
                        // Each missing key gets its own duplicate and its own modification. An
                        // instance missing three keys is modified three times and adds 3 to
                        // counter.
                        var attr = iref.Attributes.Duplicate();
                        // The value is the key itself, so a key "Name" gets the value "Name". The
                        // counter only rises when both setting the string and committing to the
                        // document succeed.
                        if (attr?.SetUserString(field.Key, field.Key) == true && doc.Objects.ModifyAttributes(iref, attr, true))
                            counter++;
                    }
                }
            }

            if (counter > 0)
            {
                if (counter > 1)
                    RhinoApp.WriteLine(LOC.STR("{0} Field keys added", this), counter);
                else
                    RhinoApp.WriteLine(LOC.STR("One field key added", this));

                doc.Views.Redraw();
            }
            else
                RhinoApp.WriteLine(LOC.STR("No missing field keys found", this));
            // Blank keys are counted once per field per instance, so two instances of one
            // definition with a blank key give 2.
            if (blankCounter > 1)
                RhinoApp.WriteLine(LOC.STR("{0} Blank key names found.", this), blankCounter);
            else if (blankCounter == 1)
                RhinoApp.WriteLine(LOC.STR("One blank key name found", this));

            // Finding blank keys alone still returns Nothing.
            return counter >= 1 ? Result.Success : Result.Nothing;
        }
    }
}
