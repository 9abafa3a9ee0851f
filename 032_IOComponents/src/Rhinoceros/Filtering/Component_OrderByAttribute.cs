/*
 * Sorts a list of model content by the value of a named attribute and outputs both the reordered
 * content and the sorted values. Before each solve, the component tells the key parameter which
 * content types are arriving, so the key parameter knows which types to take its attributes from.
 * SolveInstance reads each item's value for the key and discards values that cannot be compared.
 * It then orders the pairs with StructuralObjectComparer and writes the two outputs from the same
 * ordered array, so they stay aligned index by index.
 */
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Rhinoceros;

namespace IOComponents.Rhinoceros.Filtering;

public class Component_OrderByAttribute : ZuiComponent
{
    const string _Values_ = "Values";

    /// <summary>
    /// Inputs are read by position in this array, so their order must match the i++ sequence in
    /// SolveInstance.
    /// </summary>
    static readonly ParamDefinition[] inputs =
    {
        new ParamDefinition(new Param_ModelContent
        {
            Name = "Content",
            NickName = "C",
            Description = "The content to sort",
            Access = GH_ParamAccess.list
        }),
        new ParamDefinition(new Param_ModelAttributeKey
        {
            Name = "Key",
            NickName = "K",
            Description = "The key to use as the sorting criteria",
            BaseProperty = nameof(UserText),
        })
    };
    static readonly ParamDefinition[] outputs =
    {
        new(new Param_ModelContent
        {
            Name = "Content",
            NickName = "C",
            Description = "Input content sorted by value",
            Access = GH_ParamAccess.list
        }),
        new (new Param_GenericObject
        {
            Name = _Values_,
            NickName = _Values_[..1],
            Description = "The sorted list of values",
            Access = GH_ParamAccess.list,
            Hidden = true,
        }, ParamRelevance.Primary)
    };

    public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;
    public override Guid ComponentGuid => new("{91f1eafc-4804-4f9f-96ad-35be27178c36}");
    protected override Bitmap Icon => BitmapExtension.LoadSVG("OrderByAttribute");
    public Component_OrderByAttribute() : base("Order Content", "Order", "Order content by key",
        ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
    {
    }
    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void BeforeSolveInstance()
    {
        if (Params.Input[1] is Param_ModelAttributeKey p && Params.Input[0].VolatileData is var data)
        {
            var x = data.AllData(true).Cast<ModelContent>();
            // With no incoming content the base types are cleared to null rather than set to an
            // empty array.
            p.BaseDataTypes = x.Any() ? x.Select(x=>x.GetType()).ToArray() : null;
        }
        base.BeforeSolveInstance();
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
        // Incremented as each input is read, so Content must be fetched before Key.
        int i = 0;
        if (Params.Input[1] is Param_ModelAttributeKey)
        {
            try 
            {
                if  (GetDataList<IGH_ModelContentData>(DA, inputs[i++].Param.Name, out var content) 
                  && TryGetData<GH_String>(DA, inputs[i++].Param.Name, out var key)
                  && content is not null && key is not null) 
                {
                    var valued = new List<(object? key, IGH_ModelContentData content)>(content.Count);
                
                    // A blank key or empty list leaves valued empty, so both outputs are set to
                    // empty lists.
                    if (content.Count > 0 && !string.IsNullOrWhiteSpace(key.Value))
                    {
                        // Pressing Escape stops the loop early, and only the items read so far are
                        // sorted and output.
                        foreach (var item in content.TakeWhileIsNotEscapeKeyDown(this))
                        {
                            object? value = null;

                            if (item is not null)
                            {
                                if (!item.TryGetPropertyValue(key.Value, out value))
                                {
                                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error,
                                        $"'{key.Value}' is not defined on '{item}'");
                                }
                                else if (value is not IComparable)
                                {
                                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error,
                                        $"Content can not be sorted by {key.Value}");

                                    // Non-comparable values become null, so the item is still
                                    // output and ordered as a null key.
                                    value = null;
                                }
                            }

                            // Null items are kept with a null key rather than dropped.
                            valued.Add((value, item));
                        }
                    }

                    // OrderBy is stable, so items with equal keys keep their input order.
                    var ordered = valued.OrderBy(x => x.Item1, StructuralObjectComparer.Instance)
                        .TakeWhileIsNotEscapeKeyDown(this)
                        .ToArray();

                    var j = 0;
                    // Both outputs use the same ordered array, so content index n pairs with value
                    // index n.
                    TrySetDataList(DA, outputs[j++].Param.Name, () => ordered.Select(x => x.Item2));
                    TrySetDataList(DA, outputs[j++].Param.Name, () => ordered.Select(x => x.Item1));
                }
            }
            catch (Exception ex)
            {
                // Any exception is reported as a warning, and outputs not yet set stay unset.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, ex.Message);
            }
        }
    }
}
