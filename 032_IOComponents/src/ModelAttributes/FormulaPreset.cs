/*
 * Builds a static registry of Rhino text-field formula presets, each pairing a list of Grasshopper
 * input parameters with a solver delegate that reads those inputs and writes a "%<...>%" formula
 * string to output 0 of the owning component. The static constructor fills the registry once, so
 * every FormulaPreset instance shares the same parameter objects and delegates. An instance holds
 * only CurrentKey, which picks the preset that GetInputParams and SolveInstance look up. The
 * owning component is expected to build its inputs from GetInputParams for the current key before
 * calling SolveInstance, since each delegate reads inputs by fixed index. CreateTwin copies a
 * parameter so it can be used apart from the shared originals.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Rhinoceros.Params;
using System.Linq;
using Rhino.Commands;
using Component = Grasshopper.Kernel.GH_Component;
using Grasshopper.Kernel.Undo;
using Grasshopper.Kernel.Undo.Actions;
using Grasshopper.Rhinoceros;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// An instance holds only the selected preset key; all preset definitions live in the static
    /// registry.
    /// </summary>
    public class FormulaPreset
    {
        /// <summary>
        /// Signature for every preset solver: it reads inputs from DA by index, writes its formula
        /// to output index 0, and reports problems as runtime messages on Owner rather than by
        /// throwing.
        /// </summary>
        public delegate void SolvePreset(IGH_DataAccess DA, Grasshopper.Kernel.IGH_Component Owner);
        /// <summary>
        /// Maps a preset's display key to its input parameter array and solver. The parameter
        /// objects are created once here and shared by every instance, so any change to one of them
        /// shows in all components that use it directly.
        /// </summary>
        private static readonly Dictionary<string, (IGH_Param[] Params, SolvePreset Method)> _allPresets = new Dictionary<string, (IGH_Param[] Params, SolvePreset Method)>();
        /// <summary>
        /// Returns the same dictionary object, not a copy, so callers can read and also add or
        /// remove presets.
        /// </summary>
        public static Dictionary<string, (IGH_Param[] Params, SolvePreset Method)> AllPresets => _allPresets;
        #region Constructor
        /// <summary>
        /// Does nothing; the static constructor has already filled the registry before the first
        /// instance is built.
        /// </summary>
        public FormulaPreset()
        {
        }

        /// <summary>
        /// Runs once, before the first use of the type, and fills the registry. Dictionary.Add
        /// throws on a repeated key, and an exception here makes the type unusable for the rest of
        /// the process, so every key below must be unique.
        /// </summary>
        static FormulaPreset()
        {
            #region 01 Area
            // Area accepts a referenced model object and an optional unit system, and yields an
            // Area formula that names the object by its id.
            AllPresets.Add("Area",
            (
                new IGH_Param[]
                {
                    new Param_ModelObject
                    {
                        // The order of this array is the index order the delegate reads: 0 is the
                        // object, 1 is the optional units.
                        Name = "Object",
                        NickName = "O",
                        Description = "Object",
                    },
                    new Param_ModelUnitSystem
                    {
                        Name="Units",
                        NickName="U",
                        Description="Units",
                        Optional = true
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // Both locals start null so that, when the optional units input has no data,
                    // units stays null and the unit-free formula is chosen.
                    GH_ModelObject geometry = null;
                    GH_ModelUnitSystem units = null;
                    // Without an object nothing is output; the return value of GetData for the
                    // optional units is dropped on purpose, since missing units is allowed.
                    if (!DA.GetData(0, ref geometry)) return;
                    _ = DA.GetData(1, ref units);
                    // Enum.IsDefined rejects a BaseSystem holding an integer that matches no
                    // UnitSystem member, so such values never reach the formula text.
                    if (units != null && !Enum.IsDefined(typeof(UnitSystem), units.BaseSystem))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{units.BaseSystem}' is not a valid unit value");
                        return;
                    }
                    // The formula refers to the object by its model id, so only inputs that
                    // GH_ReferencedData recognises as referenced are accepted; others get a
                    // warning and no output.
                    if (!GH_ReferencedData.IsReferencedData(geometry))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{geometry.TypeName}' is not a referenced instance.");
                        return;
                    }

                    // If the conversion gives null, neither branch below runs and the delegate
                    // ends with no output and no message.
                    var obj = GH_Convert.ToGeometryBase(geometry.Geometry);
                    if (obj != null)
                    {
                        // All eight listed types share the same handling; any other geometry type
                        // falls to the default branch and gets an error.
                        switch (obj.ObjectType)
                        {
                            case ObjectType.Curve:
                            case ObjectType.Extrusion:
                            case ObjectType.Surface:
                            case ObjectType.Hatch:
                            case ObjectType.Mesh:
                            case ObjectType.MeshFace:
                            case ObjectType.SubD:
                            case ObjectType.Brep:
                                // Curves are the only case with an extra test: an open curve gets
                                // an error, while closed curves continue to the formula.
                                if (obj.ObjectType == ObjectType.Curve && !(obj as Curve).IsClosed)
                                {
                                    Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error,$"'{obj.ObjectType.ToString()}' is not closed.");
                                    return;
                                }
                                var id = geometry.Id;
                                // None and Unset are treated like no units at all. For example,
                                // BaseSystem Meters yields %<Area("id","Meters")>%, while None
                                // yields %<Area("id")>%.
                                if (units != null)
                                {
                                    if (units.BaseSystem == UnitSystem.None || units.BaseSystem == UnitSystem.Unset)
                                        DA.SetData(0, $"%<Area(\"{id}\")>%");
                                    else
                                        DA.SetData(0, $"%<Area(\"{id}\",\"{units.BaseSystem}\")>%");
                                }
                                else
                                    DA.SetData(0, $"%<Area(\"{id}\")>%");
                                break;
                            // Covers types such as points, which have no area here.
                            default:
                                Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{geometry.TypeName}' is not a valid object type to perform area calculation");
                                break;
                        }
                    }
                }
            ));
            #endregion

            #region 02 Attribute User Text
            // Attribute User Text yields a UserText formula built from the object id and a key.
            AllPresets.Add("Attribute User Text",
            (
                new IGH_Param[]
                {
                    new Param_ModelObject
                    {
                        // Index 0 is the object and index 1 the key; both inputs must have data or
                        // the delegate outputs nothing.
                        Name = "Object",
                        NickName = "O",
                        Description = "Object",
                    },
                    new Param_String
                    {
                        Name = "Key",
                        NickName = "K",
                        Description = "User Attribute Key"
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // This preset reads the object's Id directly and does not run the
                    // referenced-data check that the Object Layer and Object Name presets use.
                    GH_ModelObject id = null;
                    string key = "";
                    if (!DA.GetData(0, ref id)) return;
                    if (!DA.GetData(1, ref key)) return;
                    // A key that is null, empty or only whitespace gets an error; any other key is
                    // inserted into the formula as given, with no escaping.
                    if (string.IsNullOrWhiteSpace(key))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Key cannot be empty or null");
                        return;
                    }
                    DA.SetData(0, $"%<UserText(\"{id.Id}\",\"{key}\")>%");
                }
            ));
            #endregion

            #region 03 Block Attribute Text
            // Block Attribute Text takes three strings and names the literal "block" in place of
            // an object id.
            AllPresets.Add("Block Attribute Text",
            (
                new IGH_Param[]
                {
                    new Param_String
                    {
                        // Indices 0, 1 and 2 are key, prompt and default value, matching the order
                        // of the three GetData calls below.
                        Name = "Key",
                        NickName = "K",
                        Description = "Key"
                    },
                    new Param_String
                    {
                        Name = "Prompt",
                        NickName = "P",
                        Description = "Prompt"
                    },
                    new Param_String
                    {
                        Name = "Value",
                        NickName = "V",
                        Description = "Default Value"
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // All three inputs are required, but empty strings pass: key "Tag", prompt ""
                    // and value "" yield %<UserText("block","Tag","","")>%.
                    string key = "";
                    string prompt = "";
                    string value = "";
                    if (!DA.GetData(0, ref key)) return;
                    if (!DA.GetData(1, ref prompt)) return;
                    if (!DA.GetData(2, ref value)) return;
                    DA.SetData(0, "%<UserText(\"block\",\"" + key + "\",\"" + prompt + "\",\"" + value + "\")>%");
                }
            ));
            #endregion

            #region 04 Block Instance Count
            // Block Instance Count counts instances by their block definition's full name, not by
            // the instance id.
            AllPresets.Add("Block Instance Count",
            (
                new IGH_Param[]
                {
                    new Param_InstanceReference
                    {
                        // The only input, at index 0, is a block instance.
                        Name = "Block Instance",
                        NickName = "Bi",
                        Description = "Block Instance"
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // This starts as a new goo instance rather than null, but GetData replaces it
                    // when data is present and the delegate returns when it is not.
                    GH_InstanceReference id = new GH_InstanceReference();
                    if (!DA.GetData(0, ref id)) return;
                    // A block instance that is not a referenced one gets a warning and no output.
                    if (!GH_ReferencedData.IsReferencedData(id))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input is not a block instance reference.");
                        return;
                    }
                    // The formula uses InstanceDefinition.FullName, so two instances of the same
                    // block produce the same formula.
                    DA.SetData(0, "%<BlockInstanceCount(\"" + id.InstanceDefinition.FullName + "\")>%");
                }
            ));
            #endregion

            #region 05 Block Instance Name
            // Block Instance Name yields a formula for the name of the block used by one
            // particular instance.
            AllPresets.Add("Block Instance Name",
            (
                new IGH_Param[]
                {
                    new Param_InstanceReference
                    {
                        // The only input, at index 0, is a block instance.
                        Name = "Block Instance",
                        NickName = "Bi",
                        Description = "Block Instance"
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // Same handling as Block Instance Count: a present, referenced instance is
                    // required.
                    GH_InstanceReference id = new GH_InstanceReference();
                    if (!DA.GetData(0, ref id)) return;
                    if (!GH_ReferencedData.IsReferencedData(id))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input is not a block instance reference.");
                        return;
                    }
                    // Unlike the count preset, this one uses the instance's own ReferenceID, so
                    // each instance produces a different formula.
                    DA.SetData(0, $"%<BlockInstanceName(\"{id.ReferenceID}\")>%");
                }
            ));
            #endregion

            #region 06 Curve Length
            // Curve Length follows the Area pattern but accepts only curves.
            AllPresets.Add("Curve Length",
            (
                new IGH_Param[]
                {
                    new Param_ModelObject
                    {
                        // Index 0 is the curve and index 1 the optional units, read the same way
                        // as in the Area preset.
                        Name = "Curve",
                        NickName = "C",
                        Description = "Curve"
                    },
                    new Param_ModelUnitSystem
                    {
                        Name="Units",
                        NickName="U",
                        Description="Units",
                        Optional = true
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // The unit check, referenced-data check and conversion below match the Area
                    // preset step by step.
                    GH_ModelObject geometry = null;
                    GH_ModelUnitSystem units = null;
                    if (!DA.GetData(0, ref geometry)) return;
                    _ = DA.GetData(1, ref units);
                    if (units != null && !Enum.IsDefined(typeof(UnitSystem), units.BaseSystem))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{units.BaseSystem}' is not a valid unit value");
                        return;
                    }
                    if (!GH_ReferencedData.IsReferencedData(geometry))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{geometry.TypeName}' is not a referenced instance.");
                        return;
                    }

                    var obj = GH_Convert.ToGeometryBase(geometry.Geometry);
                    if (obj != null)
                    {
                        // Only ObjectType.Curve is accepted, and there is no closed-curve test, so
                        // open curves are allowed here though Area rejects them.
                        switch (obj.ObjectType)
                        {
                            case ObjectType.Curve:
                                    var id = geometry.Id;
                                    // None and Unset again give the unit-free form; for example,
                                    // Feet yields %<CurveLength("id","Feet")>%.
                                    if (units != null)
                                    {
                                        if (units.BaseSystem == UnitSystem.None || units.BaseSystem == UnitSystem.Unset)
                                            DA.SetData(0, $"%<CurveLength(\"{id}\")>%");
                                        else
                                            DA.SetData(0, $"%<CurveLength(\"{id}\",\"{units.BaseSystem}\")>%");
                                    }
                                    else
                                        DA.SetData(0, $"%<CurveLength(\"{id}\")>%");
                                break;
                            // Every non-curve geometry gets an error and no output.
                            default:
                                Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{geometry.TypeName}' is not a valid curve type");
                                break;
                        }
                    }
                }
            ));
            #endregion

            #region 07 Date
            // Date takes a required date-time format and an optional culture.
            AllPresets.Add("Date",
            (
                new IGH_Param[]
                {
                    new Param_DateTimeFormat
                    {
                        // Index 0 is the format and index 1 the optional culture.
                        Name = "Format",
                        NickName = "F",
                        Description = "Date Time Format"
                    },
                    new Param_Culture
                    {
                        Name="Culture",
                        NickName="C",
                        Description="Culture",
                        Optional = true
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // The culture's GetData result is dropped, so an empty culture input leaves
                    // culture null rather than stopping the solve.
                    GH_DateTimeFormat format = null;
                    GH_Culture culture = null;
                    if (!DA.GetData(0, ref format)) return;
                    _ = DA.GetData(1, ref culture);
                    // A missing or invalid culture gives the one-argument form. A valid culture
                    // appends its Name, such as "en-US", after a comma and space, giving
                    // %<Date("format", "en-US")>%.
                    if (culture == null || !culture.IsValid)
                        DA.SetData(0, "%<Date(\"" + format.Value + "\")>%");
                    else
                        DA.SetData(0, "%<Date(\"" + format.Value + "\", \"" + culture.Value.Name + "\")>%");
                }
            ));
            #endregion

            #region 08 Date Modified
            // Date Modified mirrors Date exactly, changing only the formula name.
            AllPresets.Add("Date Modified",
            (
                new IGH_Param[]
                {
                    new Param_DateTimeFormat
                    {
                        // Index 0 is the format and index 1 the optional culture.
                        Name = "Format",
                        NickName = "F",
                        Description = "Date Time Format"
                    },
                    new Param_Culture
                    {
                        Name="Culture",
                        NickName="C",
                        Description="Culture",
                        Optional = true
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // The null and IsValid test on culture below works as in the Date preset.
                    GH_DateTimeFormat format = null;
                    GH_Culture culture = null;
                    if (!DA.GetData(0, ref format)) return;
                    _ = DA.GetData(1, ref culture);
                    if (culture == null || !culture.IsValid)
                        DA.SetData(0, "%<DateModified(\"" + format.Value + "\")>%");
                    else
                        DA.SetData(0, "%<DateModified(\"" + format.Value + "\", \"" + culture.Value.Name + "\")>%");
                }
            ));
            #endregion

            #region 09 Document User Text
            // Document User Text yields a DocumentText formula for one document-level key.
            AllPresets.Add("Document User Text",
            (
                new IGH_Param[]
                {
                    new Param_String
                    {
                        // The only input, at index 0, is the key string.
                        Name = "Key",
                        NickName = "K",
                        Description = "Document Key"
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // A whitespace-only or empty key gets an error; any other key is inserted as
                    // given.
                    string key = "";
                    if (!DA.GetData(0, ref key)) return;
                    if (string.IsNullOrWhiteSpace(key))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Key cannot be empty or null");
                        return;
                    }
                    DA.SetData(0, "%<DocumentText(\"" + key + "\")>%");
                }
            ));
            #endregion

            #region 10 File Name
            // File Name encodes two switches in a small numeric code passed as the formula
            // argument.
            AllPresets.Add("File Name",
            (
                new IGH_Param[]
                {
                    new Param_Boolean
                    {
                        // Both switches default to true, so an unchanged component yields the
                        // plain %<FileName>% form.
                        Name="Full Path",
                        NickName="P",
                        Description="Include full path"
                    }.SetDefaultValue(true),
                    new Param_Boolean
                    {
                        Name="Extension",
                        NickName="E",
                        Description="Include file extension"
                    }.SetDefaultValue(true)
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // Both inputs are required, but their defaults mean they normally have data.
                    bool fullPath = true;
                    bool ext = true;
                    if (!DA.GetData(0, ref fullPath)) return;
                    if (!DA.GetData(1, ref ext)) return;
                    // The code adds 1 when the full path is left out and 2 when the extension is
                    // left out. For example, path off and extension on gives 1, path on and
                    // extension off gives 2, and both off gives 3, giving %<FileName("3")>%.
                    int code = 0;
                    if (!fullPath) code++;
                    if (!ext) code += 2;
                    // Code 0 means both are included and uses the form with no parentheses or
                    // argument.
                    if (code == 0)
                        DA.SetData(0, "%<FileName>%");
                    else
                        DA.SetData(0, "%<FileName(\"" + code.ToString() + "\")>%");
                }
            ));
            #endregion

            #region 11 Model Units
            // Model Units has no inputs and always yields the same fixed formula.
            AllPresets.Add("Model Units",
            (
                new IGH_Param[]
                {
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // With no inputs there is nothing to check, and the output does not depend on
                    // data.
                    DA.SetData(0, "%<ModelUnits()>%");
                }
            ));
            #endregion

            #region 12 Notes
            // Notes has no inputs and always yields a fixed formula.
            AllPresets.Add("Notes",
            (
                new IGH_Param[]
                {
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // The same string is written on every solve.
                    DA.SetData(0, "%<Notes()>%");
                }
            ));
            #endregion

            #region 13 Number of Pages
            // Number of Pages has no inputs and always yields a fixed formula.
            AllPresets.Add("Number of Pages",
            (
                new IGH_Param[]
                {},
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // Fixed output; the empty parameter array means the component shows no inputs
                    // for this preset.
                    DA.SetData(0, "%<NumPages()>%");
                }
            ));
            #endregion

            #region 14 Object Layer
            // Object Layer yields a formula for a referenced object's layer, keyed by the object
            // id.
            AllPresets.Add("Object Layer",
            (
                new IGH_Param[]
                {
                    new Param_ModelObject
                    {
                        // The only input, at index 0, is the model object.
                        Name = "Object",
                        NickName = "O",
                        Description = "Object",
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // Objects that are not referenced get a warning and no output.
                    GH_ModelObject id = null;
                    if (!DA.GetData(0, ref id)) return;
                    if (!GH_ReferencedData.IsReferencedData(id))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{id.TypeName}' is not a referenced instance.");
                        return;
                    }
                    DA.SetData(0, $"%<ObjectLayer(\"{id.Id}\")>%");
                }
            ));
            #endregion

            #region 15 Object Name
            // Object Name works like Object Layer and differs only in the formula name.
            AllPresets.Add("Object Name",
            (
                new IGH_Param[]
                {
                    new Param_ModelObject
                    {
                        // The only input, at index 0, is the model object.
                        Name = "Object",
                        NickName = "O",
                        Description = "Object",
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // A present, referenced object is required, as in Object Layer.
                    GH_ModelObject id = null;
                    if (!DA.GetData(0, ref id)) return;
                    if (!GH_ReferencedData.IsReferencedData(id))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{id.TypeName}' is not a referenced instance.");
                        return;
                    }
                    DA.SetData(0, $"%<ObjectName(\"{id.Id}\")>%");
                }
            ));
            #endregion

            #region 16 Page Height
            // Page Height has no inputs and always yields a fixed formula.
            AllPresets.Add("Page Height",
            (
                new IGH_Param[]
                {
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // Fixed output, independent of any data.
                    DA.SetData(0, "%<PageHeight()>%");
                }
            ));
            #endregion

            #region 17 Page Name
            // Page Name has no inputs and always yields a fixed formula.
            AllPresets.Add("Page Name",
            (
                new IGH_Param[]
                {},
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // Fixed output, independent of any data.
                    DA.SetData(0, "%<PageName()>%");
                }
            ));
            #endregion

            #region 18 Page Number
            // Page Number yields the page-number formula, optionally followed by an integer offset
            // written into the formula text.
            AllPresets.Add("Page Number",
            (
                new IGH_Param[]
                {
                    new Param_Integer
                    {
                        // The Offset input at index 0 is required; the delegate outputs nothing
                        // until it has a value.
                        Name = "Offset",
                        NickName = "O",
                        Description = "Offset value to be added or subtracted from the Layout page number"
                    }
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // Zero gives the bare form. A non-zero offset is joined with " + ", so 3 gives
                    // %<PageNumber() + 3>% and -2 gives %<PageNumber() + -2>%.
                    int offset = 0;
                    if (!DA.GetData(0, ref offset)) return;
                    if (offset == 0)
                        DA.SetData(0, "%<PageNumber()>%");
                    else
                        DA.SetData(0, "%<PageNumber() + " + offset.ToString() + ">%");
                }
            ));
            #endregion

            #region Page Width
            // Page Width has no inputs and always yields a fixed formula.
            AllPresets.Add("Page Width",
            (
                new IGH_Param[]
                {},
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // Fixed output, independent of any data.
                    DA.SetData(0, "%<PageWidth()>%");
                }
            ));
            #endregion

            #region Paper Name
            // Paper Name has no inputs and always yields a fixed formula.
            AllPresets.Add("Paper Name",
            (
                new IGH_Param[]
                {},
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // Fixed output, independent of any data.
                    DA.SetData(0, "%<PaperName()>%");
                }
            ));
            #endregion

            #region 19 Point Coordinate
            // Point Coordinate yields a formula naming a referenced point and the axes to show.
            AllPresets.Add("Point Coordinate",
            (
                new IGH_Param[]
                {
                    new Param_Point
                    {
                        // Index 0 is the point and indices 1 to 3 are the X, Y and Z switches,
                        // each defaulting to true.
                        Name = "Point",
                        NickName = "P",
                        Description = "Point"
                    },
                    new Param_Boolean
                    {
                        Name="X-coordinate",
                        NickName="X",
                        Description="Include X-coordinate"
                    }.SetDefaultValue(true),
                    new Param_Boolean
                    {
                        Name="Y-coordinate",
                        NickName="Y",
                        Description="Include Y-coordinate"
                    }.SetDefaultValue(true),
                    new Param_Boolean
                    {
                        Name="Z-coordinate",
                        NickName="Z",
                        Description="Include Z-coordinate"
                    }.SetDefaultValue(true)
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // All four inputs are required, so a missing point or switch stops the solve
                    // before any output.
                    GH_Point point = null;
                    bool xCo = true;
                    bool yCo = true;
                    bool zCo = true;
                    if (!DA.GetData(0, ref point)) return;
                    if (!DA.GetData(1, ref xCo)) return;
                    if (!DA.GetData(2, ref yCo)) return;
                    if (!DA.GetData(3, ref zCo)) return;
                    // Letters are added in fixed X, Y, Z order from the switches. For example, X
                    // and Z on with Y off gives "XZ", and all three off gives an empty string in
                    // the formula.
                    string coordinate = "";
                    if (xCo) coordinate += "X";
                    if (yCo) coordinate += "Y";
                    if (zCo) coordinate += "Z";
                    // The axis string is built before this check, but it is only used when the
                    // point is a referenced one.
                    if (!GH_ReferencedData.IsReferencedData(point))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "'" + point.TypeName + "' is not a referenced instance.");
                        return;
                    }
                    // The point is named by its ReferenceID, in the same way as Block Instance
                    // Name.
                    DA.SetData(0, $"%<PointCoordinate(\"{point.ReferenceID}\",\"{coordinate}\")>%");
                }
            ));
            #endregion

            #region 20 Volume
            // Volume accepts a referenced object, optional units and an Open switch that is passed
            // into the formula as the text True or False.
            AllPresets.Add("Volume",
            (
                new IGH_Param[]
                {
                    new Param_ModelObject
                    {
                        // Indices: 0 object, 1 optional units, 2 the Open switch, which defaults
                        // to false.
                        Name = "Object",
                        NickName = "O",
                        Description = "Object",
                    },
                    new Param_ModelUnitSystem
                    {
                        Name="Units",
                        NickName="U",
                        Description="Units",
                        Optional = true
                    },
                    new Param_Boolean
                    {
                        Name="Open",
                        NickName="O",
                        Description="Allow Open Objects"
                    }.SetDefaultValue(false)
                },
                delegate (IGH_DataAccess DA, IGH_Component Owner)
                {
                    // The object and the Open switch are required, while units may be missing, as
                    // the dropped GetData result shows.
                    GH_ModelObject geometry = null;
                    GH_ModelUnitSystem units = null;
                    bool addOpenObj = false;
                    if (!DA.GetData(0, ref geometry)) return;
                    _ = DA.GetData(1, ref units);
                    if (!DA.GetData(2, ref addOpenObj)) return;
                    // Units and referenced-data checks match the Area preset.
                    if (units != null && !Enum.IsDefined(typeof(UnitSystem), units.BaseSystem))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{units.BaseSystem}' is not a valid unit value");
                        return;
                    }
                    if (!GH_ReferencedData.IsReferencedData(geometry))
                    {
                        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{geometry.TypeName}' is not a referenced instance.");
                        return;
                    }

                    var obj = GH_Convert.ToGeometryBase(geometry.Geometry);
                    if (obj != null)
                    {
                        // The accepted set differs from Area: curves, hatches and mesh faces are
                        // left out here and get the default error.
                        switch (obj.ObjectType)
                        {
                            case ObjectType.Extrusion:
                            case ObjectType.Surface:
                            case ObjectType.Mesh:
                            case ObjectType.SubD:
                            case ObjectType.Brep:
                                var id = geometry.Id;
                                // The Open flag is always the last argument. For example, Meters
                                // with Open on gives %<Volume("id","Meters","True")>%, and no
                                // units with Open off gives %<Volume("id","False")>%.
                                if (units != null)
                                {
                                    if (units.BaseSystem == UnitSystem.None || units.BaseSystem == UnitSystem.Unset)
                                        DA.SetData(0, $"%<Volume(\"{id}\",\"{(addOpenObj ==  true ? "True" : "False")}\")>%");
                                    else
                                        DA.SetData(0, $"%<Volume(\"{id}\",\"{units.BaseSystem}\",\"{(addOpenObj ==  true ? "True" : "False")}\")>%");
                                }
                                else
                                    DA.SetData(0, $"%<Volume(\"{id}\",\"{(addOpenObj == true ? "True" : "False")}\")>%");

                                break;
                            // Geometry types outside the accepted set get an error naming the
                            // input's type.
                            default:
                                Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{geometry.TypeName}' is not a valid object type to perform volume calculation");
                                break;
                        }
                    }
                }
            ));
            #endregion
        }
        #endregion

        /// <summary>
        /// Returns the shared parameter objects of the current preset, not copies. An unknown
        /// CurrentKey gives an empty array, so the component shows no inputs.
        /// </summary>
        public IGH_Param[] GetInputParams()
        {
            if (AllPresets.Keys.Contains(CurrentKey))
                return AllPresets[CurrentKey].Params;
            else
                return new IGH_Param[] { };
        }

        /// <summary>
        /// Runs the current preset's solver. An unknown key does nothing, so output 0 stays unset
        /// and no message is raised.
        /// </summary>
        public void SolveInstance(IGH_DataAccess DA, IGH_Component Owner)
        {
            if (AllPresets.Keys.Contains(CurrentKey))
                AllPresets[CurrentKey].Method(DA, Owner);
        }

        /// <summary>
        /// Public and freely assignable; it is not checked against the registry, and lookups fall
        /// back to the empty behaviour above when it matches no key.
        /// </summary>
        public string CurrentKey = "Area";

        /// <summary>
        /// Ordinal, case-sensitive string comparison against CurrentKey.
        /// </summary>
        public bool IsKeySelected(string key)
        {
            return (CurrentKey == key);
        }


        /// <summary>
        /// Makes a separate copy of a parameter, with its own instance id, so the copy can sit on a
        /// component without sharing state with the original.
        /// </summary>
        public static IGH_Param CreateTwin(IGH_Param param)
        {
            // The original attributes are saved so the finally block can put them back whether
            // duplication succeeds or throws.
            var bakAttr = param.Attributes;
            try
            {
                // A parameter with null attributes gets temporary NullAttributes only for the
                // duration of the duplication; the finally block restores null afterwards.
                if (param.Attributes == null)
                    param.Attributes = new NullAttributes();

                var clone = GH_ComponentParamServer.CreateDuplicate(param);
                // A fresh instance GUID keeps the copy from sharing the original's identity in the
                // document.
                clone.NewInstanceGuid();

                // When the canvas shows full names and the copy allows its nickname to change, the
                // nickname is set to the full Name so the copy displays the long name.
                if (clone.MutableNickName && Grasshopper.CentralSettings.CanvasFullNames)
                {
                    clone.NickName = clone.Name;
                }

                // Angle settings of number parameters are copied by hand onto the duplicate, so
                // the copy treats angles and degrees the same way as the source.
                if (param is Param_Number p1)
                {
                    if (clone is Param_Number p)
                    {
                        p.AngleParameter = p1.AngleParameter;
                        p.UseDegrees = p1.UseDegrees;
                    }
                }

                return clone;
            }
            finally
            {
                // Runs on both success and exception, leaving the source parameter's attributes as
                // they were before the call.
                param.Attributes = bakAttr; 
            }
        }

        /// <summary>
        /// A live view of the registry's keys, for example for building a selection list. It
        /// reflects any later change to AllPresets.
        /// </summary>
        public static IEnumerable<string> AllPresetKeys => _allPresets.Keys;
    }
}
