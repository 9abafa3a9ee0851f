/*
 * Filters a list of model content with a predicate, keeping items in input order and stopping once
 * a limit of passing items is reached. SolveInstance evaluates each item in turn, records a pass
 * flag for it, collects the passing items and counts them. The loop ends early when the count
 * equals the limit or when Escape is pressed. Buffers are allocated only for outputs that exist,
 * and any exception becomes an error message.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Params;

namespace IOComponents.Rhinoceros.Filtering
{
    public class Component_FilterByPredicate : ZuiComponent
    {
        /// <summary>
        /// Limit defaults to 1 and has Secondary relevance.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(
                new Param_ModelContent
                {
                    Name = "Content",
                    NickName = "C",
                    Description = "The content to filter",
                    Access = GH_ParamAccess.list,
                }
            ),
            new ParamDefinition(
                new Param_Predicate
                {
                    Name = "Filter",
                    NickName = "F",
                    Description = "Determines the filtering criteria that the content must satisfy to be included",
                }
            ),
            new ParamDefinition(
                new Param_Integer
                {
                    Name = "Limit",
                    NickName = "L",
                    Description = "Max number of items to filter." + Environment.NewLine + "For an unlimited filtering remove this parameter.",
                }.SetDefaultValue(1),
                ParamRelevance.Secondary
            ),
        };

        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(
                new Param_ModelContent
                {
                    Name = "Content",
                    NickName = "C",
                    Description = "Input content filtered by value",
                    Access = GH_ParamAccess.list,
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Boolean
                {
                    Name = "Pass",
                    NickName = "P",
                    Description = "Whether or not input Content passes the filter.",
                    Access = GH_ParamAccess.list,
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_Integer
                {
                    Name = "Count",
                    NickName = "C",
                    Description = "Items count." + Environment.NewLine + "For a more performant way of knowing how many items pass this filter remove all outputs but this."
                },
                ParamRelevance.Secondary
            ),
        };

        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        public override Guid ComponentGuid => new Guid("{d6cb16a3-a3d9-4506-b5c3-f82e48fd20b9}");

        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("FilterByAttribute");

        public Component_FilterByPredicate()
        : base
        (
            "Filter Content",
            "Filter",
            "Separate content by filter condition",
            ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory
        )
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            try
            {
                int _i = 0;

                #region Inputs
                if (!this.GetDataList(DA, inputs[_i++].Param.Name, out List<IGH_ModelContentData> contents))
                { return; }

                if (!this.TryGetData(DA, inputs[_i++].Param.Name, out GH_Predicate predicate))
                { return; }

                // A null limit never equals the count, so every item is then tested. A limit of 0
                // or less never matches either, because the count is at least 1 whenever it is
                // compared.
                if (!this.TryGetData(DA, inputs[_i++].Param.Name, out int? limit))
                { return; }

                #endregion

                // With empty content or no predicate, nothing is computed and no outputs are set.
                if (contents != null && contents.Count > 0 && predicate != null)
                {
                    (List<IGH_ModelContentData> data, bool[] pass, int count) = (
                        Params.IndexOfOutputParam("Content") >= 0 ? new List<IGH_ModelContentData>() : null,
                        Params.IndexOfOutputParam("Pass") >= 0 ? new bool[contents.Count] : null,
                        0
                    );

                    // k only advances when the pass array exists, because the argument of a
                    // null-conditional call is not evaluated when pass is null.
                    int k = 0;

                    foreach (var content in contents.TakeWhileIsNotEscapeKeyDown(this))
                    {
                        bool pass_i = predicate.Invoke(content);

                        // Items after an early stop are never tested and keep false. For example,
                        // with limit 2 and five items whose first two pass, the flags are true,
                        // true, false, false, false.
                        pass?.SetValue(pass_i, k++);

                        if (pass_i)
                        {
                            data?.Add(content); count++;

                            // The check comes after the increment, so with limit 1 the loop stops
                            // at the first passing item.
                            if (limit == count) { break; }
                        }
                    }

                    int _o = 0;

                    #region Outputs
                    TrySetDataList(DA, outputs[_o++].Param.Name, () => data);

                    TrySetDataList(DA, outputs[_o++].Param.Name, () => pass);

                    TrySetData(DA, outputs[_o++].Param.Name, () => count);
                    #endregion
                }
            }
            catch (Exception ex)
            {
                // An exception from the predicate or the reads stops the solve and leaves the
                // outputs unset.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, ex.Message);
            }
        }
    }
}
