/*
 * Adds user-string keys to block instances for each attribute field their block definition
 * declares but the instance lacks, seeding each key with the field's default value or the empty
 * user-string marker. Two entry points feed the same per-instance routine: the interactive
 * command, which uses picked instances or every instance reference in the document, and a named
 * callback that takes a document serial number, an object list and an optional definition id. Both
 * pass running counts of added keys and blank key names by reference, and the callback hands only
 * the added count back through its arguments.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;

namespace Commands.Commands
{
    public class AddMissingBlockAttributeKeys : Command
    {
        public AddMissingBlockAttributeKeys()
        {
            // The static field guards registration, so constructing the command more than once
            // registers the callback only once.
            if (_addMissingBlockAttributeKeysHook == null)
            {
                var name = nameof(AddMissingBlockAttributeKeys);
                _addMissingBlockAttributeKeysHook = AddMissingBlockAttributeKeysHook;
                HostUtils.RegisterNamedCallback(name, _addMissingBlockAttributeKeysHook);
            }
        }

        static EventHandler<NamedParametersEventArgs> _addMissingBlockAttributeKeysHook;

        static void AddMissingBlockAttributeKeysHook(object sender, NamedParametersEventArgs args)
        {
            // The TryGet result is not checked here; the null test below is what ends the callback
            // when no document matches the serial number.
            args.TryGetUnsignedInt("doc", out uint docSerialNumber);
            var doc = RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
            if (doc == null)
            {
                return;
            }
            int emptyFields = 0;
            int fieldsAdded = 0;
            args.TryGetRhinoObjects("objects", out var objects);
            if (objects != null)
            {
                foreach (var obj in objects)
                {
                    AddMissingFields(doc, obj, ref emptyFields, ref fieldsAdded);
                }
            }
            // Instances of the given definition feed the same counters, so an instance both listed
            // in "objects" and referencing idefId is visited twice, and the second visit finds its
            // keys present and adds none.
            if (args.TryGetGuid("idefId", out var idefId) && idefId != Guid.Empty)
            {
                var idef = doc.InstanceDefinitions.Find(idefId, true);
                if (idef != null)
                {
                    foreach (var iref in idef.GetReferences(0))
                    {
                        AddMissingFields(doc, iref, ref emptyFields, ref fieldsAdded);
                    }
                }
            }
            // Reports the total from both sources back to the caller through the same argument
            // object.
            args.Set("fieldsAdded", fieldsAdded);
        }

        /// <summary>
        /// Returns true only when at least one key was added to this instance, and false for a null
        /// document, a non-instance object or no change; for example, fieldsAdded entering as 3
        /// with two keys written leaves it at 5 and returns true.
        /// </summary>
        static bool AddMissingFields(RhinoDoc doc, RhinoObject obj, ref int emptyFields, ref int fieldsAdded)
        {
            var instance = obj as InstanceObject;
            if (doc == null || instance == null)
            {
                return false;
            }
            var runningFieldsAdded = fieldsAdded;
            var id = instance.Id;

            foreach (var f in TextFields.GetInstanceAttributeFields(instance.InstanceDefinition))
            {
                // A field without a key cannot become a user string, so it is only counted and
                // skipped.
                if (string.IsNullOrEmpty(f.Key))
                {
                    emptyFields++;
                    continue;
                }
                // The instance is looked up again by id on each pass because a previous pass may
                // have modified its attributes and dropped the old reference; if the id no longer
                // resolves, the remaining fields are abandoned.
                instance = doc.Objects.Find(id) as InstanceObject;
                if (instance == null)
                {
                    break;
                }

                if (instance.Attributes.GetUserString(f.Key) == null)
                {
                    var atts = instance.Attributes.Duplicate();
                    // A null or empty default is stored as CommonObject.EmptyUserString so the key
                    // is still written; a null duplicate or a failed set leaves success false and
                    // nothing is modified.
                    var success = (atts?.SetUserString(f.Key, string.IsNullOrEmpty(f.DefaultValue) ? CommonObject.EmptyUserString : f.DefaultValue)) ?? false;
                    if (success)
                    {
                        success = doc.Objects.ModifyAttributes(instance, atts, false);
                    }
                    instance = null;
                    if (success)
                    {
                        ++runningFieldsAdded;
                    }
                }
            }
            var r = runningFieldsAdded > fieldsAdded;
            fieldsAdded = runningFieldsAdded;
            return r;
        }

        public override string EnglishName => LOC.COMMANDNAME(nameof(AddMissingBlockAttributeKeys));

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            GetObject go = new GetObject();
            go.AddOption(Localization.LocalizeString("AllBlockInstances", 219));
            go.SetCommandPrompt(Localization.LocalizeString("Select block instances to update", 2646));
            go.GeometryFilter = ObjectType.InstanceReference;
            // At least one object and no upper limit; an Option result is also accepted so
            // choosing the option alone continues the command.
            var res = go.GetMultiple(1, 0);
            if (res != GetResult.Object && res != GetResult.Option)
                return Result.Cancel;

            var returnObjects = go.Objects();
            // Index 1 is the only option added, AllBlockInstances; it replaces any picked objects
            // with every instance reference in the document, hidden and locked ones included.
            if (go.OptionIndex() == 1)
            {
                var settings = new ObjectEnumeratorSettings() { HiddenObjects = true, LockedObjects = true, ObjectTypeFilter = ObjectType.InstanceReference };
                returnObjects = doc.Objects.GetObjectList(settings).Select(c => new ObjRef(c)).ToArray();
            }

            int fieldsAdded = 0;
            int emptyFields = 0;
            foreach (var objRef in returnObjects)
            {
                AddMissingFields(doc, objRef?.Object(), ref emptyFields, ref fieldsAdded);
            }
            if (fieldsAdded > 0)
            {
                if (fieldsAdded > 1)
                    RhinoApp.WriteLine(Localization.LocalizeString("{0} Field keys added", this, 246), fieldsAdded);
                else
                    RhinoApp.WriteLine(Localization.LocalizeString("One field key added", this, 363));
                doc.Views.Redraw();
            }
            else
            {
                RhinoApp.WriteLine(Localization.LocalizeString("No missing field keys found", this, 425));
            }

            // Blank key names are reported separately so the user learns why some fields received
            // no key.
            if (emptyFields > 1)
                RhinoApp.WriteLine(Localization.LocalizeString("{0} Blank key names found.", this, 441), emptyFields);
            else if (emptyFields == 1)
                RhinoApp.WriteLine(Localization.LocalizeString("One blank key name found", this, 442));

            // Success only when a key was actually added; otherwise the command reports Nothing.
            if (fieldsAdded >= 1)
                return Result.Success;
            return Result.Nothing;
        }
    }
}
