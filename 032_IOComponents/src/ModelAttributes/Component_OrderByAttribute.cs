/*
 * Sorts a list of model content by the value each item holds for one key, read either from a typed
 * attribute or from user text, and returns the items grouped in key order along with the distinct
 * keys. The menu switches the key parameter between those two sources and re-solves. Before each
 * solution, the key parameter is linked to the content input and the mode is shown in the
 * component message. During solving, items are bucketed in a sorted dictionary whose comparer
 * orders keys of mixed runtime types.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino.Runtime;

namespace IOComponents.ModelAttributes
{
    public class Component_OrderByAttribute : ZuiComponent
    {
        /// <summary>
        /// Builds the input and output definitions once, shared by every instance through the
        /// static fields at the end of the class.
        /// </summary>
        static Component_OrderByAttribute()
        {
            inputs = new ParamDefinition[]
            {
                new ParamDefinition(new Param_ModelContent
                {
                    Name = "Content",
                    NickName = "C",
                    Description = "The content to sort",
                    Optional = true,
                    Access = GH_ParamAccess.list
                }),
                new ParamDefinition(new Param_ModelAttributeKey
                {
                    Name = "Key",
                    NickName = "K",
                    Description = "The key to use as the sorting criteria",
                    Optional = true
                })
            };
            outputs = new ParamDefinition[]
            {
                new ParamDefinition(new Param_ModelContent
                {
                    Name = "Content",
                    NickName = "C",
                    Description = "The sorted content",
                    Access = GH_ParamAccess.list
                }),
                new ParamDefinition(new Param_GenericObject
                {
                    Name = "Values",
                    NickName = "V",
                    Description = "The sorted list of unique values",
                    Access = GH_ParamAccess.list,
                    Hidden = true
                }, ParamRelevance.Primary)
            };
        }

        public override GH_Exposure Exposure => GH_Exposure.tertiary;
        public override Guid ComponentGuid => new Guid("{91f1eafc-4804-4f9f-96ad-35be27178c36}");
        protected override Bitmap Icon => UIUtility.LoadSVG("OrderByAttribute");

        public Component_OrderByAttribute()
            : base
            (
                "Order Content",
                "Order",
                "Order content by value",
                ModuleOptions.ComponentsCategory,
                ModuleOptions.ContentSubcategory
            )
        {

        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;
        protected override void BeforeSolveInstance()
        {
            // Runs before every solution, so the key parameter always refers to the current
            // content input and the message tracks the mode chosen in the menu.
            if (Params.Input[1] is Param_ModelAttributeKey source)
            {
                source.ContentParam = Params.Input[0];
                Message = source.Source == Param_ModelAttributeKey.AttributeSource.Properties ? "Attributes" : "User Text";
            }

            base.BeforeSolveInstance();
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The counter walks the input definitions in declaration order, so the reads below
            // must stay in the same order as the inputs array.
            var i = 0;
            if (Params.Input[1] is Param_ModelAttributeKey source)
            {
                try
                {
                    if (!TryGetDataList<GH_ModelContent>(DA, inputs[i++].Param.Name, out var contents)) return;
                    if (!TryGetData<GH_String>(DA, inputs[i++].Param.Name, out var keyParam)) return;
                    if (contents == null) return;
                    if (keyParam == null) return;

                    // Keys are grouped by value, and each group keeps its items in input order.
                    // Mixed key types such as double and string are ordered by CompareKeys.
                    var values = new SortedDictionary<object, List<GH_ModelContent>>(Comparer<object>.Create(CompareKeys));
                    // With an empty list or a blank key, nothing is grouped, yet both outputs are
                    // still set to empty lists.
                    if (contents.Length > 0 && !string.IsNullOrWhiteSpace(keyParam.Value))
                    {
                        foreach (var content in contents)
                        {
                            if (content == null) continue;

                            if (source.Source == Param_ModelAttributeKey.AttributeSource.Properties)
                            {
                                if (!ReflectionExtensions.TryGetValueFromProperty(keyParam.Value, content, out var property))
                                {
                                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{keyParam.Value}' attribute is not defined on '{content}'");
                                    continue;
                                }

                                // Only comparable values can act as sorted-dictionary keys. A null
                                // value passes this check and is turned into an empty string
                                // below.
                                if (!(property is IComparable) && property != null)
                                {
                                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Content can not be sorted by " + keyParam.Value);
                                    continue;
                                }

                                if (property == null)
                                {
                                    // An empty string stands for a missing value, so such items
                                    // form one group, and the Values output reports it as null.
                                    property = string.Empty;
                                }

                                if (!values.TryGetValue(property, out var group))
                                {
                                    values.Add(property, group = new List<GH_ModelContent>());
                                }

                                group.Add(content);
                            }
                            else if (source.Source == Param_ModelAttributeKey.AttributeSource.UserText)
                            {
                                // Only component content carries user text, so other content is
                                // skipped without a warning.
                                if (!(content is GH_ModelComponentContent component)) continue;

                                if (!component.UserText.TryGetValue(keyParam.Value, out var value))
                                {
                                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{keyParam.Value}' user text is not defined on '{content}'");
                                    continue;
                                }

                                if (value == null && !string.IsNullOrWhiteSpace(value))
                                {
                                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Content can not be sorted by " + keyParam.Value);
                                    continue;
                                }

                                if (string.IsNullOrWhiteSpace(value))
                                {
                                    value = string.Empty;
                                }

                                // Trimmed text is passed through TextFields.TryFormat against the
                                // active Rhino document, and if formatting fails the raw value is
                                // used.
                                if (!TextFields.TryFormat(value.Trim(), Instances.ActiveRhinoDoc, out var property))
                                {
                                    property = value;
                                }

                                // Text that parses as a number is keyed as a double so it sorts
                                // numerically. For example, "10", "2" and "abc" give 2, then 10,
                                // then "abc". The doubles come before the string because their
                                // type names compare lower.
                                if (double.TryParse(property, out double number))
                                {
                                    if (!values.TryGetValue(number, out var group))
                                    {
                                        values.Add(number, group = new List<GH_ModelContent>());
                                    }

                                    group.Add(content);
                                }
                                else
                                {
                                    if (!values.TryGetValue(property, out var group))
                                    {
                                        values.Add(property, group = new List<GH_ModelContent>());
                                    }

                                    group.Add(content);
                                }
                            }
                        }
                    }

                    // The same counter is reset to index the output definitions.
                    i = 0;
                    // Groups are flattened in ascending key order. An item appears once, under the
                    // key it produced.
                    TrySetDataList(DA, outputs[i++].Param.Name, () => values.Values.SelectMany(x => x).ToList());
                    // Each unique key is listed once, and the empty-string placeholder is mapped
                    // back to null.
                    TrySetDataList(DA, outputs[i++].Param.Name, () => values.Keys.Select(x => Equals(x, string.Empty) ? null : x));
                }
                catch (Exception e)
                {
                    // Any exception during grouping, such as one raised while comparing keys,
                    // becomes an error message on the component instead of propagating.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, e.Message);
                }
            }
        }

        /// <summary>
        /// Adds a pair of mode items whose checked state reflects the key parameter's current
        /// source.
        /// </summary>
        public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
        {
            base.AppendAdditionalMenuItems(menu);

            if (Params.Input[1] is Param_ModelAttributeKey source)
            {
                Menu_AppendSeparator(menu);
                Menu_AppendItem(menu, "Use Attributes", PropertySourceClick, true, source.Source == Param_ModelAttributeKey.AttributeSource.Properties).ToolTipText = "Order content by type attribute value";
                Menu_AppendItem(menu, "Use User Text", UserTextSourceClick, true, source.Source == Param_ModelAttributeKey.AttributeSource.UserText).ToolTipText = "Order content by user text value";
            }
        }
        /// <summary>
        /// Returning early when the mode is already Properties avoids recording an empty undo step.
        /// The undo event is recorded before the state changes so it captures the previous mode.
        /// </summary>
        private void PropertySourceClick(object sender, EventArgs e)
        {
            if (Params.Input[1] is Param_ModelAttributeKey source)
            {
                if (source.Source == Param_ModelAttributeKey.AttributeSource.Properties) return;
                RecordUndoEvent("Order Mode Changed");
                source.Source = Param_ModelAttributeKey.AttributeSource.Properties;
                source.Description = "The attribute to use as the sorting criteria";
                // Expiring the solution runs BeforeSolveInstance again, which refreshes the
                // message to the new mode.
                ExpireSolution(true);
            }
        }
        /// <summary>
        /// Mirrors PropertySourceClick for the user text mode, with the same
        /// undo-then-change-then-expire order.
        /// </summary>
        private void UserTextSourceClick(object sender, EventArgs e)
        {
            if (Params.Input[1] is Param_ModelAttributeKey source)
            {
                if (source.Source == Param_ModelAttributeKey.AttributeSource.UserText) return;
                RecordUndoEvent("Order Mode Changed");
                source.Source = Param_ModelAttributeKey.AttributeSource.UserText;
                source.Description = "The user text key to use as the sorting criteria";
                ExpireSolution(true);
            }
        }

        /// <summary>
        /// Keys of different runtime types are ordered by the ordinal order of their
        /// assembly-qualified type names, so each type forms its own contiguous block. Keys of the
        /// same type use the default comparer. Null keys never reach this method because null
        /// values are replaced with an empty string first.
        /// </summary>
        private static int CompareKeys(object x, object y)
        {
            var tx = x.GetType();
            var ty = y.GetType();
            if (tx != ty)
                return string.CompareOrdinal(tx.AssemblyQualifiedName, ty.AssemblyQualifiedName);
            return Comparer<object>.Default.Compare(x, y);
        }

        /// <summary>
        /// Assigned only in the static constructor and returned by Inputs and Outputs.
        /// </summary>
        private static readonly ParamDefinition[] inputs;
        private static readonly ParamDefinition[] outputs;
    }
}
