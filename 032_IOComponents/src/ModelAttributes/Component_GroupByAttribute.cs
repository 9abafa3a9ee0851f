/*
 * Groups model content into branches by the value of a named type attribute or user-text entry.
 * Before each solve, BeforeSolveInstance links the key parameter to the content input and shows
 * the active source in the Message. SolveInstance collects the contents into a dictionary keyed by
 * the looked-up value. It then outputs one branch per key plus the list of keys. The context menu
 * switches the key parameter's Source, records an undo step and re-solves.
 */
using System;
using System.Collections.Generic;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino.Geometry;
using IOComponents.Attributes;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace IOComponents.ModelAttributes
{


    #region class ZuiComponent

    public class Component_GroupByAttribute : ZuiComponent
    {

        #region properties

        /// <summary>
        /// Determines where the component will be exposed in the panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{709cb378-b1fa-4b92-aff4-8138831b0cdf}");

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("GroupByAttribute");

        #endregion
        #region construction

        public Component_GroupByAttribute() : base("Group Content", "Group", "Group content by value", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        { }
        #endregion

        #region parameters

        /// <summary>
        /// Content is read as a whole list so every item is grouped in one pass. The Key names an
        /// attribute or a user-text entry, depending on the key parameter's Source.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] inputs =
        {
            new ZuiComponent.ParamDefinition(
                new Param_ModelContent
                {
                    Name = "Content",
                    NickName = "C",
                    Description = "The content to group",
                    Optional = true,
                    Access = GH_ParamAccess.list
                }
            ),
            new ZuiComponent.ParamDefinition(
                new Param_ModelAttributeKey
                {
                    Name = "Key",
                    NickName = "K",
                    Description = "The attribute to use as a branching criteria",
                    Optional = true,
                }
            ),
        };

        protected override ZuiComponent.ParamDefinition[] Inputs => inputs;

        /// <summary>
        /// The tree output holds one branch per distinct key value; the hidden Values list gives
        /// each branch's key in the same order.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] outputs =
        {
            new ZuiComponent.ParamDefinition(
                new Param_ModelContent
                {
                    Name  = "Content",
                    NickName = "C",
                    Description = "The branched content",
                    Access = GH_ParamAccess.tree,
                }
            ),
            new ZuiComponent.ParamDefinition(
                new Param_GenericObject
                {
                    Name  = "Values",
                    NickName = "V",
                    Description = "The list of values found using the attribute filter",
                    Access = GH_ParamAccess.list,
                    Hidden = true,
                },
                ZuiComponent.ParamRelevance.Primary
            ),
        };

        protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

        #endregion

        #region methods

        /// <summary>
        /// Runs before each solve: it points the key parameter at the content input and refreshes
        /// the Message after a menu switch has triggered a new solution.
        /// </summary>
        protected override void BeforeSolveInstance()
        {
            if (Params.Input[1] is Param_ModelAttributeKey k)
            {
                k.ContentParam = Params.Input[0];
                Message = k.Source == Param_ModelAttributeKey.AttributeSource.Attribute
                    ? "Attributes"
                    : "User Text";
            }

            base.BeforeSolveInstance();
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var i = 0;
            // Everything depends on the second input being a Param_ModelAttributeKey, since its
            // Source decides how keys are read; otherwise the outputs stay unset.
            if (Params.Input[1] is Param_ModelAttributeKey k)
            {
                // Any exception thrown inside this block is caught by the empty handler at its
                // end, so the solve finishes without a runtime message.
                try
                {
                    if (!TryGetDataList(DA, inputs[i++].Param.Name, out GH_ModelContent[] contents)) { return; }
                    if (!TryGetData(DA, inputs[i++].Param.Name, out GH_String keyParam)) { return; }

                    if (contents == null) { return; }
                    if (keyParam == null) { return; }

                    // Groups are keyed by object equality. For example, three contents whose
                    // attribute values are "A", "B" and "A" yield two groups: one holds the first
                    // and third items, the other holds the second.
                    var data = new Dictionary<object, List<GH_ModelContent>>();

                    // With no contents or a blank key the dictionary stays empty, and both outputs
                    // are still set from it, giving empty results.
                    if (contents.Length > 0 && !string.IsNullOrWhiteSpace(keyParam.Value))
                    {
                        foreach (var content in contents)
                        {
                            if (content == null) { continue; }

                            if (k.Source == Param_ModelAttributeKey.AttributeSource.Attribute)
                            {
                                // The attribute is looked up by property name on the content
                                // through reflection. An item lacking it adds an error and joins
                                // no group, while the remaining items are still grouped.
                                if (!ReflectionExtensions.TryGetValueFromProperty(keyParam.Value, content, out var key))
                                { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{keyParam.Value}' attribute is not defined on '{content}'"); continue; }

                                // Dictionary keys cannot be null, so items whose attribute value
                                // is null are grouped under the Type.Missing placeholder.
                                if (key == null) key = Type.Missing;

                                if (!data.TryGetValue(key, out var list)) { data.Add(key, list = new List<GH_ModelContent>()); }
                                list.Add(content);
                            }
                            else if (k.Source == Param_ModelAttributeKey.AttributeSource.UserText)
                            {
                                // Only component content carries user text here; other kinds of
                                // content are skipped without a message.
                                if (content is GH_ModelComponentContent co)
                                {
                                    if (!co.UserText.TryGetValue(keyParam.Value, out string key))
                                    { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{keyParam.Value}' user text is not defined on '{content}'"); continue; }

                                    // A null user-text value is grouped under string.Empty, for
                                    // the same null-key reason.
                                    if (key == null) key = string.Empty;
                                    if (!data.TryGetValue(key, out var list)) { data.Add(key, list = new List<GH_ModelContent>()); }
                                    list.Add(content);
                                }
                            }
                        }
                    }

                    i = 0;
                    // A Dictionary's Keys and Values enumerate in matching order, so branch n of
                    // the tree lines up with entry n of the Values list.
                    TrySetDataTree(DA, outputs[i++].Param.Name, () => data.Values);
                    TrySetDataList(DA, outputs[i++].Param.Name, () => data.Keys.Select(x =>
                    {
                        // The placeholders that stand for null values are reported as null rather
                        // than as the placeholder objects.
                        if (x != Type.Missing && x != (object) string.Empty)
                            return x;
                        else
                            return null;
                    }));
                }
                catch { }
            }
        }
        #endregion

        #region menu
        /// <summary>
        /// Adds a checked pair of items showing the active source; choosing one calls the matching
        /// handler below.
        /// </summary>
        public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
        {
            base.AppendAdditionalMenuItems(menu);

            if (Params.Input[1] is Param_ModelAttributeKey k)
            {
                Menu_AppendSeparator(menu);

                Menu_AppendItem(menu, "Use Attributes", PropertySourceClick, null, true, k.Source == Param_ModelAttributeKey.AttributeSource.Attribute).ToolTipText = "Group content by type attribute value";
                Menu_AppendItem(menu, "Use User Text", UserTextSourceClick, null, true, k.Source == Param_ModelAttributeKey.AttributeSource.UserText).ToolTipText = "Group content by user text value";
            }
        }

        /// <summary>
        /// Returns early when Attributes is already active, so no undo record or recompute happens.
        /// The undo event is recorded before Source changes, so undoing restores the previous mode.
        /// ExpireSolution(true) then re-solves, and BeforeSolveInstance updates the Message.
        /// </summary>
        private void PropertySourceClick(object sender, EventArgs e)
        {
            if (Params.Input[1] is Param_ModelAttributeKey k)
            {
                if (k.Source == Param_ModelAttributeKey.AttributeSource.Attribute)
                    return;

                RecordUndoEvent("Group Mode Changed");
                k.Source = Param_ModelAttributeKey.AttributeSource.Attribute;
                k.Description = "The attribute to use as the branching criteria";

                ExpireSolution(true);
            }
        }

        /// <summary>
        /// Mirrors PropertySourceClick for the User Text source, and rewrites the key description
        /// to refer to user-text keys.
        /// </summary>
        private void UserTextSourceClick(object sender, EventArgs e)
        {
            if (Params.Input[1] is Param_ModelAttributeKey k)
            {
                if (k.Source == Param_ModelAttributeKey.AttributeSource.UserText)
                    return;

                RecordUndoEvent("Group Mode Changed");
                k.Source = Param_ModelAttributeKey.AttributeSource.UserText;
                k.Description = "The user text key to use as the branching criteria";

                ExpireSolution(true);
            }
        }
        #endregion
    }
    #endregion
}
