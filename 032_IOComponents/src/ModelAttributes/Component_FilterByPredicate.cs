/*
 * Filters a list of model content by testing one value per item against a rule, and outputs the
 * items that match. The Key input's Source setting picks the value: either a value looked up on
 * the item by the key's text, or the item's user text entry under that key. The context-menu
 * handlers switch that Source, record an undo step and re-solve. BeforeSolveInstance runs before
 * each solve and links the key parameter to the Content input.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Special;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.Runtime;

using System.Drawing;

namespace IOComponents.ModelAttributes
{
    public class Component_FilterByPredicate : ZuiComponent
    {
        /// <summary>
        /// Input order is fixed here: SolveInstance reads them by incrementing an index into this
        /// array, so reordering entries changes which name each read uses.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[] {
            new ParamDefinition(new Param_ModelContent()
            {
                 Name = "Content",
                 NickName = "C",
                 Description = "The content to filter",
                 Optional = true,
                 Access = GH_ParamAccess.list
            }),
            new ParamDefinition(new Param_ModelAttributeKey()
            {
                 Name = "Key",
                 NickName = "K",
                 Description = "The attribute to use as a search criteria",
                 Optional = true
            }),
            new ParamDefinition(new Param_Predicate()
            {
                 Name = "Rule",
                 NickName = "R",
                 Description = "Defines the criteria that each element value must match to be included",
                 Optional = true
            })
        };

        /// <summary>
        /// The single output is written with the index reset to zero, so it must stay first.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelContent()
            {
                Name = "Content",
                NickName = "C",
                Description = "The content that matched the filtering criteria",
                Access = GH_ParamAccess.list
            })
        };

        public override GH_Exposure Exposure => GH_Exposure.tertiary;
        public override Guid ComponentGuid => new Guid("{d6cb16a3-a3d9-4506-b5c3-f82e48fd20b9}");
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("FindAllByAttribute");

        public Component_FilterByPredicate()
          : base("Filter Content", "Filter", "Filter content by a rule", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory) { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// The cast on input 1 guards every use of the key; if that slot holds another parameter
        /// type, no link is made and no message is shown.
        /// </summary>
        protected override void BeforeSolveInstance()
        {
            if (Params.Input[1] is Param_ModelAttributeKey key)
            {
                // The key parameter is given the Content input before the base solve runs, and the
                // component message is set to show the current mode.
                key.ContentParam = Params.Input[0];
                Message = key.Source == Param_ModelAttributeKey.AttributeSource.Attribute ? "Attributes" : "User Text";
            }

            base.BeforeSolveInstance();
        }

        /// <summary>
        /// Reads all three inputs before checking for nulls, so any read that reports failure ends
        /// the solve with nothing written.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;

            if (Params.Input[1] is Param_ModelAttributeKey key)
            {
                try
                {
                    if (!TryGetDataList(DA, inputs[index++].Param.Name, out GH_ModelContent[] values))
                        return;

                    if (!TryGetData(DA, inputs[index++].Param.Name, out GH_String text))
                        return;

                    if (!TryGetData(DA, inputs[index++].Param.Name, out GH_Predicate predicate))
                        return;

                    if (values is null)
                        return;

                    if (text is null)
                        return;

                    var list = new List<GH_ModelContent>();

                    // An empty content list, a blank key or a missing rule skips the loop but
                    // still writes an empty list to the output.
                    if (values.Length > 0 && !string.IsNullOrWhiteSpace(text.Value) && predicate != null)
                    {
                        foreach (var item in values)
                        {
                            // Null entries are dropped silently and do not raise a warning.
                            if (item is null)
                                continue;

                            if (key.Source == Param_ModelAttributeKey.AttributeSource.Attribute)
                            {
                                // A failed lookup adds a warning for that item and excludes it. A
                                // lookup that succeeds but yields null excludes the item without a
                                // warning.
                                if (!ReflectionExtensions.TryGetValueFromProperty(text.Value, item, out object value))
                                {
                                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, string.Format("'{0}' attribute is not defined on '{1}'", text.Value, item));
                                }
                                else if (value != null)
                                {
                                    // The found value is converted to Grasshopper goo so that the
                                    // rule sees the same wrapped types as values from any other
                                    // source.
                                    var goo = GH_Convert.ToGoo(value);
                                    if (predicate.Value(goo))
                                    {
                                        list.Add(item);
                                    }
                                }
                            }
                            else if (key.Source == Param_ModelAttributeKey.AttributeSource.UserText)
                            {
                                // In user text mode, only GH_ModelComponentContent items are
                                // tested; other content types are excluded without a warning.
                                if (item is GH_ModelComponentContent component)
                                {
                                    if (!component.UserText.TryGetValue(text.Value, out string raw))
                                    {
                                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, string.Format("'{0}' user text is not defined on '{1}'", text.Value, item));
                                    }
                                    else if (!string.IsNullOrEmpty(raw))
                                    {
                                        // The trimmed text is first formatted against the active
                                        // Rhino document. If formatting fails, the original
                                        // untrimmed text is used instead.
                                        if (!TextFields.TryFormat(raw.Trim(), Grasshopper.Instances.ActiveRhinoDoc, out string value))
                                            value = raw;

                                        // Text that parses as a double becomes a GH_Number, so
                                        // numeric rules apply: "12.5" is tested as the number
                                        // 12.5, and "abc" is tested as a string. The parse uses
                                        // the current culture's number format.
                                        if (double.TryParse(value, out double d))
                                        {
                                            var goo = new GH_Number(d);
                                            if (predicate.Value(goo))
                                            {
                                                list.Add(item);
                                            }
                                        }
                                        else
                                        {
                                            var goo = new GH_String(value);
                                            if (predicate.Value(goo))
                                            {
                                                list.Add(item);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // Any exception thrown inside the try block is caught by the empty catch
                    // below, so the solve then ends without setting the output.
                    index = 0;
                    TrySetDataList(DA, outputs[index++].Param.Name, () => list);
                }
                catch { }
            }
        }

        /// <summary>
        /// Adds two checked items after the base menu; the item matching the key's current Source
        /// is shown checked.
        /// </summary>
        public override void AppendAdditionalMenuItems(System.Windows.Forms.ToolStripDropDown menu)
        {
            base.AppendAdditionalMenuItems(menu);

            if (Params.Input[1] is Param_ModelAttributeKey key)
            {
                Menu_AppendSeparator(menu);
                Menu_AppendItem(menu, "Use Attributes", new EventHandler(PropertySourceClick), null, true, key.Source == Param_ModelAttributeKey.AttributeSource.Attribute).ToolTipText = "Filter content by type attribute value";
                Menu_AppendItem(menu, "Use User Text", new EventHandler(UserTextSourceClick), null, true, key.Source == Param_ModelAttributeKey.AttributeSource.UserText).ToolTipText = "Filter content by user text key";
            }
        }

        /// <summary>
        /// Does nothing if Attribute mode is already active, so re-selecting it records no undo
        /// step.
        /// </summary>
        private void PropertySourceClick(object sender, EventArgs e)
        {
            if (Params.Input[1] is Param_ModelAttributeKey key)
            {
                if (key.Source == Param_ModelAttributeKey.AttributeSource.Attribute)
                    return;

                // The undo event is recorded before the Source changes, so undo restores the
                // previous mode. ExpireSolution(true) then re-runs the filter under the new mode.
                RecordUndoEvent("Filter Mode Changed");
                key.Source = Param_ModelAttributeKey.AttributeSource.Attribute;
                key.Description = "The attribute to use as the branching criteria";
                ExpireSolution(true);
            }
        }

        /// <summary>
        /// Mirrors PropertySourceClick for user text mode: it returns early if already active, then
        /// records undo, sets the key description and re-solves.
        /// </summary>
        private void UserTextSourceClick(object sender, EventArgs e)
        {
            if (Params.Input[1] is Param_ModelAttributeKey key)
            {
                if (key.Source == Param_ModelAttributeKey.AttributeSource.UserText)
                    return;

                RecordUndoEvent("Filter Mode Changed");
                key.Source = Param_ModelAttributeKey.AttributeSource.UserText;
                key.Description = "The user text key to use as the branching criteria";
                ExpireSolution(true);
            }
        }
    }
}
