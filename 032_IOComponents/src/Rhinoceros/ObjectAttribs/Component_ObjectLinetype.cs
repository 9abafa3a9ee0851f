/*
 * Builds or splits an object linetype attribute, which pairs a source (where the linetype comes
 * from) with a model linetype. SolveInstance reads the three inputs in the order of the inputs
 * array. It replaces the incoming attribute when a source or a linetype is supplied, and stops
 * with a warning if the source is not in the enum. Otherwise it writes the attribute and its two
 * parts to the outputs. VariableParameterMaintenance attaches named choices to the Source input so
 * a source can be picked by name.
 */
namespace IOComponents.Rhinoceros.ObjectAttribs;

using System;
using Rhino.DocObjects;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;
using System.Drawing;

public class Component_ObjectLinetype : ZuiComponent
{
  private static readonly Bitmap _icon24x24 = BitmapExtension.LoadSVG("DraftingLinetypeAttribute");

  /// <summary>
  /// SolveInstance reads these by stepping an index through this array, so each position must match
  /// the type read there: attribute, source, linetype.
  /// </summary>
  static readonly ParamDefinition[] inputs =
  [
    new ParamDefinition(
      new Param_ObjectDraftingLinetype
      {
        Name = "Linetype",
        NickName = "L",
        Description = "Object Linetype",
        Optional = true
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_Integer
      {
        Name = "Source",
        NickName = "S",
        Description = $"Linetype Source:\r\n" +
                      $"{(int)ObjectLinetypeSource.LinetypeFromLayer:D}) By Layer\r\n" +
                      $"{(int)ObjectLinetypeSource.LinetypeFromObject:D}) By Object\r\n" +
                      $"{(int)ObjectLinetypeSource.LinetypeFromParent:D}) By Parent",
        Optional = true
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_ModelLinetype
      {
        Name = "Model Linetype",
        NickName = "L",
        Description = "The Rhino model linetype",
        Optional = true
      },
      ParamRelevance.Primary
    )
    ];

  static readonly ParamDefinition[] outputs =
  [
    new ParamDefinition(
      new Param_ObjectDraftingLinetype
      {
        Name = "Linetype",
        NickName = "L",
        Description = "Object Linetype"
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_Integer
      {
        Name = "Source",
        NickName = "S",
        Description = $"Linetype Source:\r\n" +
                      $"{(int)ObjectLinetypeSource.LinetypeFromLayer:D}) By Layer\r\n" +
                      $"{(int)ObjectLinetypeSource.LinetypeFromObject:D}) By Object\r\n" +
                      $"{(int)ObjectLinetypeSource.LinetypeFromParent:D}) By Parent"
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_ModelLinetype
      {
        Name = "Model Linetype",
        NickName = "L",
        Description = "The Rhino model linetype"
      },
      ParamRelevance.Primary
    )
    ];

  public override GH_Exposure Exposure => GH_Exposure.tertiary;
  public override Guid ComponentGuid => new Guid("{41995f16-087e-425a-97c4-ec4fa0f78e1c}");

  protected override Bitmap Icon => _icon24x24;

  public Component_ObjectLinetype() : base("Object Linetype", "Object Linetype", "Object linetype attributes", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingAttributes) { }

  protected override ParamDefinition[] Inputs => inputs;

  protected override ParamDefinition[] Outputs => outputs;

  public override void VariableParameterMaintenance()
  {
    base.VariableParameterMaintenance();

    // The input is found by name rather than position; when no input has that name the index is
    // negative and nothing is changed.
    var sourceIndex = Params.IndexOfInputParam("Source");
    if (sourceIndex >= 0)
    {
      var sourceParam = Params.Input[sourceIndex] as Param_Integer;
      if (sourceParam is not null)
      {
        // Clearing first makes each maintenance call rebuild the list instead of appending another
        // copy of the three choices.
        sourceParam.ClearNamedValues();
        sourceParam.AddNamedValue("By Layer", (int)ObjectLinetypeSource.LinetypeFromLayer);
        sourceParam.AddNamedValue("By Parent", (int)ObjectLinetypeSource.LinetypeFromParent);
        sourceParam.AddNamedValue("By Object", (int)ObjectLinetypeSource.LinetypeFromObject);
      }
    }
  }

  protected override void SolveInstance(IGH_DataAccess DA)
  {
    int index = 0;
    // Only a failed read of the incoming attribute ends the solve with no outputs set; the source
    // and linetype reads are later judged only by whether they are null.
    if (!TryGetData<ObjectDraftingLinetype>(DA, inputs[index++].Param.Name, out var input)) return;
    TryGetData<ObjectLinetypeSource>(DA, inputs[index++].Param.Name, out var source);
    TryGetData<ModelLinetype>(DA, inputs[index++].Param.Name, out var linetype);

    // Supplying either part builds a new attribute that replaces the incoming one outright rather
    // than merging with it. For example, with only S set to By Layer, the result is By Layer with
    // Continuous, whatever linetype L carried.
    if (source.HasValue || linetype is not null)
    {
      var id = source ?? ObjectLinetypeSource.LinetypeFromObject;
      input = new ObjectDraftingLinetype.Value(id, linetype ?? ModelLinetype.Continuous);
    }

    // An integer cast to the enum can hold any value, so a Source that names no member raises a
    // warning and leaves every output unset.
    if (input is not null && !Enum.IsDefined(typeof(ObjectLinetypeSource), input.Source))
    {
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{input.Source}' is not a valid drafting lintype source value");
      return;
    }

    index = 0;
    TrySetData(DA, outputs[index++].Param.Name, () => input);
    // The null-conditional reads let an absent attribute pass through as empty outputs instead of
    // throwing.
    TrySetData(DA, outputs[index++].Param.Name, () => input?.Source);
    TrySetData(DA, outputs[index++].Param.Name, () => input?.Linetype);
  }
}
