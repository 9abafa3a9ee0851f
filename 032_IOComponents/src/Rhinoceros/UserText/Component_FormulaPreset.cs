/*
 * Keeps a static table of named presets, each pairing input parameter templates with a solver that
 * reads those inputs and writes one formula string such as %<Area("id")>% to output 0. The table
 * is filled once, in the static constructor, and shared by every instance. Each instance only
 * stores a selected key: GetInputParams returns that preset's parameter templates, and
 * SolveInstance runs its solver. CreateTwin copies a template parameter so it can be placed on a
 * component without reusing the shared instance.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Params;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace IOComponents.Rhinoceros.UserText
{
    /// <summary>
    /// Holds only the selected key per instance; the preset definitions are static and identical
    /// for every instance.
    /// </summary>
    public class Component_FormulaPreset
    {
        /// <summary>
        /// Starts on "Area", the first preset registered. If the key is set to one that is not in
        /// the table, GetInputParams yields an empty array and SolveInstance writes nothing.
        /// </summary>
        public string CurrentKey = "Area";

        /// <summary>
        /// Signature for every preset solver. DA supplies inputs in the order of the preset's
        /// parameter array, and Owner receives runtime warnings and errors. Every solver in the
        /// table writes its result to output index 0.
        /// </summary>
        public delegate void SolvePreset(IGH_DataAccess DA, IGH_Component Owner);

        /// <summary>
        /// Filled by the static constructor through Add, which throws on a repeated key, so each
        /// preset name must be distinct.
        /// </summary>
        private static readonly Dictionary<string, (IGH_Param[], SolvePreset)> _allPresets = new Dictionary<string, (IGH_Param[], SolvePreset)>();

        /// <summary>
        /// Exposes the dictionary itself rather than a copy, so additions or removals made
        /// elsewhere change the presets seen by every instance.
        /// </summary>
        public static Dictionary<string, (IGH_Param[], SolvePreset)> AllPresets => _allPresets;
        
        /// <summary>
        /// Returns the shared template array stored in the table, not a copy. Parameters from it
        /// are therefore the same objects for every instance that selects this key.
        /// </summary>
        public IGH_Param[] GetInputParams()
        {
            if (AllPresets.Keys.Contains(CurrentKey))
            {
                return AllPresets[CurrentKey].Item1;
            }
            return new IGH_Param[] { };
        }

        /// <summary>
        /// Looks up the selected preset and calls its solver with the caller's data access and
        /// owner. An unknown key is ignored silently, with no message and no output.
        /// </summary>
        public void SolveInstance(IGH_DataAccess DA, IGH_Component Owner)
        {
            if (AllPresets.Keys.Contains(CurrentKey))
            {
                AllPresets[CurrentKey].Item2(DA, Owner);
            }
        }

        /// <summary>
        /// Compares by ordinal string equality, so the check is case-sensitive.
        /// </summary>
        public bool IsKeySelected(string key)
        {
            return CurrentKey == key;
        }

        /// <summary>
        /// Duplicates a parameter, such as one of the shared templates, and gives the copy its own
        /// instance id so it can sit on a component alongside other copies of the same template.
        /// </summary>
        public static IGH_Param CreateTwin(IGH_Param param)
        {
            // Keeps the original attributes so the finally block can put them back whatever
            // happens during duplication.
            IGH_Attributes attr = param.Attributes;
            try
            {
                // The source is given null-parameter attributes while CreateDuplicate runs, per
                // the inline note. They are removed again afterwards, so a parameter that had no
                // attributes still has none on return.
                if (param.Attributes == null)
                {
                    param.Attributes = new GH_ComponentParamServer.NullParamAttributes(param); //Must be set to NullAttributes!
                }
                IGH_Param twin = GH_ComponentParamServer.CreateDuplicate(param);
                // Without a new instance guid the copy would share the source's identity.
                twin.NewInstanceGuid();
                // When the canvas shows full names and the nickname is editable, the copy shows
                // its full Name, for example "Object" instead of "O".
                if (twin.MutableNickName && CentralSettings.CanvasFullNames)
                {
                    twin.NickName = twin.Name;
                }
                // The assignment copies the angle settings from the source onto the twin.
                if (param is Param_Number num && twin is Param_Number num_twin)
                {
                    num_twin.AngleParameter = num.AngleParameter;
                    num_twin.UseDegrees = num.UseDegrees;
                }

                return twin;
            }
            finally
            {
                // Runs on success and on exception, so the source's attributes are restored even
                // if CreateDuplicate throws.
                param.Attributes = attr;
            }
        }

        /// <summary>
        /// Enumerates keys in the order the dictionary yields them, which for these Add-only
        /// inserts follows the registration order below.
        /// </summary>
        public static IEnumerable<string> AllPresetKeys => AllPresets.Keys;

        /// <summary>
        /// Runs once, before first use of the type, and registers every preset. Presets with an
        /// empty parameter array take no input and always emit the same fixed string.
        /// </summary>
        static Component_FormulaPreset()
        {
            // Area accepts one object and optional units. Only referenced objects of the listed
            // geometry types yield a formula.
            AllPresets.Add("Area", (new IGH_Param[]{
                    new Param_ModelObject(){ Name = "Object", NickName = "O", Description = "Object" },
                    new Param_ModelUnitSystem(){ Name = "Units", NickName ="U", Description ="Units", Optional = true }
                }, (DA, Owner) =>
                {
                    ModelObject model = null;
                    ModelUnitSystem units = null;

                    // The object is required, so the solver stops without output if it is missing.
                    // The return value of the units read is ignored, so absent units leave the
                    // variable null.
                    if (!DA.GetData(0, ref model)) return;
                    DA.GetData(1, ref units);

                    // BaseSystem is an enum, and an integer outside its defined members would pass
                    // type checks. This rejects such values before they are written into the
                    // formula.
                    if (units != null && !Enum.IsDefined(typeof(Rhino.UnitSystem), units.BaseSystem))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("'{0}' is not a valid unit value", units.BaseSystem));
                        return;
                    }

                    // The formula is built from the document object's id, so an object that exists
                    // only inside Grasshopper is refused with a warning.
                    if (!model.IsReferencedData())
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "'" + model.TypeName + "' is not a referenced instance.");
                        return;
                    }
                    // Curve, extrusion, surface, hatch, mesh, mesh face, SubD and Brep are
                    // accepted. Any other type gets an error and no output.
                    switch (model.ObjectType)
                    {
                        case Rhino.DocObjects.ObjectType.Curve:
                        case Rhino.DocObjects.ObjectType.Extrusion:
                        case Rhino.DocObjects.ObjectType.Surface:
                        case Rhino.DocObjects.ObjectType.Hatch:
                        case Rhino.DocObjects.ObjectType.Mesh:
                        case Rhino.DocObjects.ObjectType.MeshFace:
                        case Rhino.DocObjects.ObjectType.SubD:
                        case Rhino.DocObjects.ObjectType.Brep:
                            var id = model.Id;

                            if (units != null)
                            {
                                // None and Unset carry no unit, so the unit argument is dropped.
                                // With Millimeters the output is %<Area("id","Millimeters")>%, and
                                // with None it is %<Area("id")>%, the same as when no units are
                                // given.
                                if (units.BaseSystem == Rhino.UnitSystem.None || units.BaseSystem == Rhino.UnitSystem.Unset)
                                {
                                    DA.SetData(0, String.Format("%<Area(\"{0}\")>%", id));
                                }
                                else
                                {
                                    DA.SetData(0, String.Format("%<Area(\"{0}\",\"{1}\")>%", id, units.BaseSystem));
                                }
                            }
                            else
                            {
                                DA.SetData(0, String.Format("%<Area(\"{0}\")>%", id));
                            }
                            break;
                        default:
                            Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "'" + model.TypeName + "' is not a valid object type to perform area calculation");
                            break;
                    }
                })
            );

            // User Text takes an object and a key and emits a formula naming the object's id and
            // that key.
            AllPresets.Add("Attribute User Text", (new IGH_Param[]{
                    new Param_ModelObject(){ Name = "Object", NickName = "O", Description = "Object" },
                    new Param_String(){ Name = "Key", NickName = "K", Description = "User Attribute Key" }
                }, (DA, Owner) =>
                {
                    ModelObject obj = null;
                    var key = "";

                    if (!DA.GetData(0, ref obj)) return;
                    // Both inputs are required; an absent key ends the solve before the blank-key
                    // check.
                    if (!DA.GetData(1, ref key)) return;

                    // A key made only of spaces is rejected like a null one. Other text goes into
                    // the formula unchanged.
                    if (string.IsNullOrWhiteSpace(key))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Key cannot be empty or null");
                        return;
                    }
                    DA.SetData(0, String.Format("%<UserText(\"{0}\",\"{1}\")>%", obj.Id, key));
                })
            );

            // Block Attribute Text takes three required strings and writes them, in order after a
            // leading "block" argument, into a UserText formula.
            AllPresets.Add("Block Attribute Text", (new IGH_Param[]{
                    new Param_String(){ Name = "Key", NickName = "K", Description = "Key" },
                    new Param_String(){ Name = "Prompt", NickName = "P", Description = "Prompt" },
                    new Param_String(){ Name = "Value", NickName = "V", Description = "Default Value" }
                }, (DA, Owner) =>
                {
                    var key = "";
                    var prompt = "";
                    var value = "";

                    if (!DA.GetData(0, ref key)) return;
                    if (!DA.GetData(1, ref prompt)) return;
                    if (!DA.GetData(2, ref value)) return;

                    // The key, prompt and value are concatenated as given, with no escaping of
                    // quote characters.
                    DA.SetData(0, "%<UserText(\"block\",\"" + key + "\",\"" + prompt + "\",\"" + value + "\")>%");
                })
            );

            // Block Instance Count requires a referenced block instance and emits the path of its
            // instance definition.
            AllPresets.Add("Block Instance Count", (new IGH_Param[]{
                    new Param_InstanceReference(){ Name = "Block Instance", NickName = "Bi", Description = "Block Instance" },
                }, (DA, Owner) =>
                {
                    // The initial instance is replaced by GetData when input exists; otherwise the
                    // solver returns before using it.
                    var blockinst = new GH_InstanceReference();

                    if (!DA.GetData(0, ref blockinst)) return;

                    if (!blockinst.IsReferencedData())
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input is not a block instance reference.");
                        return;
                    }
                   
                    // This uses the definition's Path, whereas the Block Instance Name preset
                    // below uses the instance's own ReferenceID.
                    DA.SetData(0, String.Format("%<BlockInstanceCount(\"{0}\")>%", blockinst.InstanceDefinition.Path));
                })
            );

            // Block Instance Name checks the same reference as the count preset but writes the
            // instance's ReferenceID.
            AllPresets.Add("Block Instance Name", (new IGH_Param[]{
                    new Param_InstanceReference(){ Name = "Block Instance", NickName = "Bi", Description = "Block Instance" }
                }, (DA, Owner) =>
                {
                    var blockinst = new GH_InstanceReference();

                    if (!DA.GetData(0, ref blockinst)) return;

                    if (!blockinst.IsReferencedData())
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input is not a block instance reference.");
                        return;
                    }

                    DA.SetData(0, String.Format("%<BlockInstanceName(\"{0}\")>%", blockinst.ReferenceID));
                })
            );

            // Curve Length follows the same unit validation and reference check as Area but
            // accepts only the Curve object type.
            AllPresets.Add("Curve Length", (new IGH_Param[]{
                    new Param_ModelObject(){ Name = "Curve", NickName = "C", Description = "Curve" },
                    new Param_ModelUnitSystem(){ Name = "Units", NickName ="U", Description ="Units", Optional = true }
                }, (DA, Owner) =>
                {
                    ModelObject obj = null;
                    ModelUnitSystem units = null;

                    if (!DA.GetData(0, ref obj)) return;
                    DA.GetData(1, ref units);

                    if (units != null && !Enum.IsDefined(typeof(Rhino.UnitSystem), units.BaseSystem))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("'{0}' is not a valid unit value", units.BaseSystem));
                        return;
                    }

                    if (!obj.IsReferencedData())
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "'" + obj.TypeName + "' is not a referenced instance.");
                        return;
                    }

                    if (obj.ObjectType == Rhino.DocObjects.ObjectType.Curve)
                    {
                        var id = obj.Id;
                        if (units != null)
                        {
                            // For example, Meters gives %<CurveLength("id","Meters")>%, and None,
                            // Unset or missing units give the single-argument form.
                            if (units.BaseSystem == Rhino.UnitSystem.None || units.BaseSystem == Rhino.UnitSystem.Unset)
                            {
                                DA.SetData(0, String.Format("%<CurveLength(\"{0}\")>%", id));
                            }
                            else
                            {
                                DA.SetData(0, String.Format("%<CurveLength(\"{0}\",\"{1}\")>%", id, units.BaseSystem));
                            }
                        }
                        else
                        {
                            DA.SetData(0, String.Format("%<CurveLength(\"{0}\")>%", id));
                        }
                    }
                    else
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "'" + obj.TypeName + "' is not a valid curve type");
                    }
                })
            );

            // Date takes a format, defaulting to yyyy/MM/ddTHH:mm:ss, and an optional culture that
            // defaults to the invariant culture.
            AllPresets.Add("Date", (new IGH_Param[]{
                    new Param_DateTimeFormat(){ Name = "Format", NickName ="F", Description ="Date Time Format" }.SetDefaultValue("yyyy/MM/ddTHH:mm:ss"),
                    new Param_Culture(){ Name = "Culture", NickName ="C", Description ="Culture", Optional = true }.SetDefaultValue(CultureInfo.InvariantCulture)
                }, (DA, Owner) =>
                {
                    AnnotationDateTimeFormat dt = null;
                    GH_Culture cult = null;

                    if (!DA.GetData(0, ref dt)) return;
                    DA.GetData(1, ref cult);

                    // Without a usable culture the culture argument is left out. Otherwise the
                    // culture's Name follows the format, separated by a comma and a space.
                    if (cult == null || !cult.IsValid)
                    {
                        DA.SetData(0, "%<Date(\"" + dt.Value + "\")>%");
                    }
                    else
                    {
                        DA.SetData(0, "%<Date(\"" + dt.Value + "\", \"" + cult.Value.Name + "\")>%");
                    }
                })
            );

            // Date Modified mirrors Date exactly, only the formula function name differs.
            AllPresets.Add("Date Modified", (new IGH_Param[]{
                    new Param_DateTimeFormat(){ Name = "Format", NickName ="F", Description ="Date Time Format" }.SetDefaultValue("yyyy/MM/ddTHH:mm:ss"),
                    new Param_Culture(){ Name = "Culture", NickName ="C", Description ="Culture", Optional = true }.SetDefaultValue(CultureInfo.InvariantCulture)
                }, (DA, Owner) =>
                {
                    AnnotationDateTimeFormat dt = null;
                    GH_Culture cult = null;

                    if (!DA.GetData(0, ref dt)) return;
                    DA.GetData(1, ref cult);

                    if (cult == null || !cult.IsValid)
                    {
                        DA.SetData(0, "%<DateModified(\"" + dt.Value + "\")>%");
                    }
                    else
                    {
                        DA.SetData(0, "%<DateModified(\"" + dt.Value + "\", \"" + cult.Value.Name + "\")>%");
                    }
                })
            );

            // Document User Text takes one key and applies the same blank-key rejection as the
            // object user text preset.
            AllPresets.Add("Document User Text", (new IGH_Param[]{
                    new Param_String(){ Name = "Key", NickName = "K", Description = "Document Key" }
                }, (DA, Owner) =>
                {
                    var key = "";

                    if (!DA.GetData(0, ref key)) return;

                    if (string.IsNullOrWhiteSpace(key))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Key cannot be empty or null");
                        return;
                    }
                    DA.SetData(0, "%<DocumentText(\"" + key + "\")>%");
                })
            );

            // File Name combines two boolean flags, each defaulting to true, into one numeric
            // argument.
            AllPresets.Add("File Name", (new IGH_Param[]{
                    new Param_Boolean(){ Name = "Full Path", NickName = "P", Description = "Include full path" }.SetDefaultValue(true),
                    new Param_Boolean(){ Name = "Extension", NickName = "E", Description = "Include file extension" }.SetDefaultValue(true)
                }, (DA, Owner) =>
                {
                    var path = true;
                    var ext = true;

                    if (!DA.GetData(0, ref path)) return;
                    if (!DA.GetData(1, ref ext)) return;

                    // Starts at 0; clearing Full Path adds 1 and clearing Extension adds 2, so the
                    // range is 0 to 3. For example, path false and ext true gives 1 and outputs
                    // %<FileName("1")>%, while both true gives 0 and the bare %<FileName>% with no
                    // argument list.
                    var key = 0;

                    if (!path)
                    {
                        key++;
                    }

                    if (!ext)
                    {
                        key += 2;
                    }

                    if (key == 0)
                    {
                        DA.SetData(0, "%<FileName>%");
                    }
                    else
                    {
                        DA.SetData(0, "%<FileName(\"" + key.ToString() + "\")>%");
                    }
                })
            );

            // Model Units needs no input and always yields the same string.
            AllPresets.Add("Model Units", (new IGH_Param[] { },
                (DA, Owner) =>
                {
                    DA.SetData(0, "%<ModelUnits()>%");
                })
            );

            // Notes likewise takes no input and has a fixed output.
            AllPresets.Add("Notes", (new IGH_Param[] { },
                (DA, Owner) =>
                {
                    DA.SetData(0, "%<Notes()>%");
                })
            );

            // Number of Pages takes no input and has a fixed output.
            AllPresets.Add("Number of Pages", (new IGH_Param[] { },
                (DA, Owner) =>
                {
                    DA.SetData(0, "%<NumPages()>%");
                })
            );

            // Object Layer needs a referenced object of any type and emits its id.
            AllPresets.Add("Object Layer", (new IGH_Param[]{
                    new Param_ModelObject(){ Name = "Object", NickName = "O", Description = "Object" }
                }, (DA, Owner) =>
                {
                    ModelObject obj = null;

                    if (!DA.GetData(0, ref obj)) return;

                    if (!obj.IsReferencedData())
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "'" + obj.TypeName + "' is not a referenced instance.");
                        return;
                    }
                    DA.SetData(0, String.Format("%<ObjectLayer(\"{0}\")>%", obj.Id));
                })
            );

            // Object Name has the same input check as Object Layer; only the function name in the
            // output differs.
            AllPresets.Add("Object Name", (new IGH_Param[]{
                    new Param_ModelObject(){ Name = "Object", NickName = "O", Description = "Object" }
                }, (DA, Owner) =>
                {
                    ModelObject obj = null;

                    if (!DA.GetData(0, ref obj)) return;

                    if (!obj.IsReferencedData())
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "'" + obj.TypeName + "' is not a referenced instance.");
                        return;
                    }
                    DA.SetData(0, String.Format("%<ObjectName(\"{0}\")>%", obj.Id));
                })
            );

            // Page Height, Page Name, Page Width and Paper Name below take no input and each emit
            // one fixed formula.
            AllPresets.Add("Page Height", (new IGH_Param[] { },
                (DA, Owner) =>
                {
                    DA.SetData(0, "%<PageHeight()>%");
                })
            );

            AllPresets.Add("Page Name", (new IGH_Param[] { },
                (DA, Owner) =>
                {
                    DA.SetData(0, "%<PageName()>%");
                })
            );

            // Page Number takes an integer offset that is appended to the formula text.
            AllPresets.Add("Page Number", (new IGH_Param[] {
                new Param_Integer(){ Name = "Offset", NickName = "O", Description = "Offset value to be added or subtracted from the Layout page number" }
            }, (DA, Owner) =>
            {
                var offset = 0;

                if (!DA.GetData(0, ref offset)) return;

                // A zero offset gives the plain %<PageNumber()>%. Otherwise the number is appended
                // after a plus sign, so 2 gives %<PageNumber() + 2>% and -3 gives %<PageNumber() +
                // -3>%.
                if (offset == 0)
                {
                    DA.SetData(0, "%<PageNumber()>%");
                }
                else
                {
                    DA.SetData(0, "%<PageNumber() + " + offset.ToString() + ">%");
                }
            }));

            AllPresets.Add("Page Width", (new IGH_Param[] { },
                (DA, Owner) =>
                {
                    DA.SetData(0, "%<PageWidth()>%");
                })
            );

            AllPresets.Add("Paper Name", (new IGH_Param[] { },
                (DA, Owner) =>
                {
                    DA.SetData(0, "%<PaperName()>%");
                })
            );

            // Point Coordinate takes a referenced point and three flags, each defaulting to true,
            // choosing which axes to include.
            AllPresets.Add("Point Coordinate", (new IGH_Param[]{
                    new Param_Point(){ Name = "Point", NickName = "P", Description = "Point" },
                    new Param_Boolean(){ Name = "X-coordinate", NickName = "X", Description = "Include X-coordinate" }.SetDefaultValue(true),
                    new Param_Boolean(){ Name = "Y-coordinate", NickName = "Y", Description = "Include Y-coordinate" }.SetDefaultValue(true),
                    new Param_Boolean(){ Name = "Z-coordinate", NickName = "Z", Description = "Include Z-coordinate" }.SetDefaultValue(true)
                }, (DA, Owner) =>
                {
                    GH_Point point = null;
                    var x = true;
                    var y = true;
                    var z = true;

                    if (!DA.GetData(0, ref point)) return;
                    if (!DA.GetData(1, ref x)) return;
                    if (!DA.GetData(2, ref y)) return;
                    if (!DA.GetData(3, ref z)) return;

                    // Letters are appended in X, Y, Z order, so X and Z true with Y false give
                    // "XZ".
                    var key = "";

                    if (x)
                    {
                        key += "X";
                    }
                    if (y)
                    {
                        key += "Y";
                    }
                    if (z)
                    {
                        key += "Z";
                    }

                    // The reference check comes after the flags are read, so all four inputs must
                    // be present before a non-referenced point is reported.
                    if (!point.IsReferencedData())
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "'" + point.TypeName + "' is not a referenced instance.");
                        return;
                    }
                    // The point's ReferenceID is written as the first argument and the axis
                    // letters as the second.
                    DA.SetData(0, String.Format("%<PointCoordinate(\"{0}\",\"{1}\")>%", point.ReferenceID, key));
                })
            );

            // Volume accepts an object, optional units and an Open flag that defaults to false.
            AllPresets.Add("Volume", (new IGH_Param[]{
                    new Param_ModelObject(){ Name = "Object", NickName = "O", Description = "Object" },
                    new Param_ModelUnitSystem(){ Name = "Units", NickName ="U", Description ="Units", Optional = true },
                    new Param_Boolean(){ Name = "Open", NickName = "O", Description = "Allow Open Objects" }.SetDefaultValue(false)
                }, (DA, Owner) =>
                {
                    ModelObject obj = null;
                    ModelUnitSystem units = null;
                    var open = false;

                    if (!DA.GetData(0, ref obj)) return;
                    DA.GetData(1, ref units);
                    // Units stay optional as in Area, while the Open flag is required and its
                    // absence ends the solve.
                    if (!DA.GetData(2, ref open)) return;

                    if (units != null && !Enum.IsDefined(typeof(Rhino.UnitSystem), units.BaseSystem))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("'{0}' is not a valid unit value", units.BaseSystem));
                        return;
                    }

                    if (!obj.IsReferencedData())
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "'" + obj.TypeName + "' is not a referenced instance.");
                        return;
                    }

                    // Unlike Area, curves, hatches and mesh faces are not in this list and produce
                    // the volume error.
                    switch (obj.ObjectType)
                    {
                        case Rhino.DocObjects.ObjectType.Extrusion:
                        case Rhino.DocObjects.ObjectType.Surface:
                        case Rhino.DocObjects.ObjectType.Mesh:
                        case Rhino.DocObjects.ObjectType.SubD:
                        case Rhino.DocObjects.ObjectType.Brep:
                            var id = obj.Id;
                            if (units != null)
                            {
                                if (units.BaseSystem == Rhino.UnitSystem.None || units.BaseSystem == Rhino.UnitSystem.Unset)
                                {
                                    // The flag is written as the literal text True or False. With
                                    // units omitted, None or Unset and open false the output is
                                    // %<Volume("id","False")>%, and with Feet and open true it is
                                    // %<Volume("id","Feet","True")>%.
                                    DA.SetData(0, String.Format("%<Volume(\"{0}\",\"{1}\")>%", id, open ? "True" : "False"));
                                }
                                else
                                {
                                    DA.SetData(0, String.Format("%<Volume(\"{0}\",\"{1}\",\"{2}\")>%", id, units.BaseSystem, open ? "True" : "False"));
                                }
                            }
                            else
                            {
                                DA.SetData(0, String.Format("%<Volume(\"{0}\",\"{1}\")>%", id, open ? "True" : "False"));
                            }
                            break;
                        default:
                            Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "'" + obj.TypeName + "' is not a valid object type to perform volume calculation");
                            break;
                    }
                })
            );
        }
    }
}
