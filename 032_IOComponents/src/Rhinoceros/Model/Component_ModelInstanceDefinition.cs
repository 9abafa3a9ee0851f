/*
 * Creates a block definition from a name, or edits one passed in, then splits it back into
 * objects, units, name and notes. SolveInstance stops when any of the first four inputs fails to
 * read. When any input other than the definition is set, it copies the existing definition's
 * attributes, or blank ones, replaces the supplied fields and rebuilds the definition. The
 * definition output is filled only when an existing definition or a name was given. The other
 * outputs come from whatever definition results.
 */
using System;
using System.Drawing;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

using Rhino.DocObjects;

using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros;
namespace IOComponents.Rhinoceros.Model
{
  public class Component_ModelInstanceDefinition : ZuiComponent
  {
    /// <summary>
    /// Shared input definitions whose order must match the index-based reads in SolveInstance.
    /// </summary>
    private readonly static ParamDefinition[] inputs;

    /// <summary>
    /// Shared output definitions written by position in SolveInstance.
    /// </summary>
    private readonly static ParamDefinition[] outputs;

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.tertiary; }
    }

    public override Guid ComponentGuid
    {
      get { return new Guid("{eacece94-a2fa-4c51-9461-2baa582bc403}"); }
    }

    protected override Bitmap Icon
    {
      get { return BitmapExtension.LoadSVG("InstanceDefinition"); }
    }

    public Component_ModelInstanceDefinition()
  : base
  (
    "Model Block Definition",
    "Block Definition",
    "Block Definition",
    ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory
  )
    { }

    protected override ParamDefinition[] Inputs
    {
      get { return inputs; }
    }
    protected override ParamDefinition[] Outputs
    {
      get { return outputs; }
    }

    /// <summary>
    /// Validates the name, warns or remarks on incomplete input, builds the definition, then writes
    /// seven outputs in array order.
    /// </summary>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;

      // A failed read of the definition, objects, units or name ends the solve with no outputs.
      // Notes, URL and description are read without that check.
      if (!TryGetData(DA, inputs[i++].Param.Name, out ModelInstanceDefinition instanceDefinition)) { return; }
      if (!TryGetDataList(DA, inputs[i++].Param.Name, out ModelObject[] objects)) { return; }
      if (!TryGetData(DA, inputs[i++].Param.Name, out ModelUnitSystem modelUnitSystem)) { return; }
      if (!TryGetData(DA, inputs[i++].Param.Name, out string name)) { return; }
      TryGetData(DA, inputs[i++].Param.Name, out string notes);
      TryGetData(DA, inputs[i++].Param.Name, out string url);
      TryGetData(DA, inputs[i++].Param.Name, out string description);

      // A definition can only be produced from an existing one or from a new name, and this flag
      // later decides whether the definition output is set.
      bool valid = instanceDefinition is object || name is object;
      if (AnyHasValue(objects, modelUnitSystem, name, notes, url, description))
      {
        // This is only a warning. The attributes are still built below, so the part outputs can
        // carry values even when this flag is false.
        if (!valid)
        {
          AddRuntimeMessage
          (
            GH_RuntimeMessageLevel.Warning,
            $"Assign a 'Name' to create a new block definition,\r\n" +
            $"or use the 'Block Definition' input to modify an existing one."
          );
        }

        // An invalid name is an error that ends the solve before any output is written.
        if (name is object && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage
          (
            GH_RuntimeMessageLevel.Error,
            $"'{name}' is not a valid block definition name."
          );

          return;
        }

        // An empty list still replaces the objects below, so the resulting definition has no
        // objects.
        if (objects is object && !objects.Any())
        {
          AddRuntimeMessage
          (
            GH_RuntimeMessageLevel.Remark,
            $"Input parameter 'Objects' collected no data, resulting block definition will be empty."
          );
        }

        // Fields not supplied keep the incoming definition's values, and for a new definition they
        // keep the Attributes defaults.
        var attributes = instanceDefinition?.ToAttributes() ?? new ModelInstanceDefinition.Attributes();

        if (name is object) { attributes.Name = name; }
        if (notes is object) { attributes.Notes = notes; }
        if (url is object) { attributes.Url = url; }
        if (description is object) { attributes.UrlDescription = description; }
        if (objects is object) { attributes.Objects = objects; }
        if (modelUnitSystem is object) { attributes.Units = modelUnitSystem; }

        instanceDefinition = attributes.ToModelData() as ModelInstanceDefinition;
      }

      // The counter is reused for the outputs, which are written in the same order as the outputs
      // array.
      i = 0;
      // Example: with Objects set but no Name or Block Definition, valid is false. The definition
      // output is null while Objects still lists the built definition's objects.
      TrySetData(DA, outputs[i++].Param.Name, () => valid ? instanceDefinition : default(ModelInstanceDefinition));
      TrySetDataList(DA, outputs[i++].Param.Name, () => instanceDefinition?.Objects);
      TrySetData(DA, outputs[i++].Param.Name, () => instanceDefinition?.Units);
      TrySetData(DA, outputs[i++].Param.Name, () => instanceDefinition?.Name);
      TrySetData(DA, outputs[i++].Param.Name, () => instanceDefinition?.Notes);
      TrySetData(DA, outputs[i++].Param.Name, () => instanceDefinition?.Url);
      TrySetData(DA, outputs[i++].Param.Name, () => instanceDefinition?.UrlDescription);
    }

    /// <summary>
    /// Builds the definitions once for the type. Every input is optional, and Objects is the only
    /// list input.
    /// </summary>
    static Component_ModelInstanceDefinition()
    {
      inputs = new[]
      {
        new ParamDefinition(
          new Param_ModelInstanceDefinition()
          {
            Name = "Block Definition",
            NickName = "Bd",
            Description = "Model Block Definition",
            Optional = true,
          },
          ParamRelevance.Binding),

          new ParamDefinition(
           new Param_ModelObject()
           {
             Name = "Objects",
             NickName = "O",
             Description = "Model objects used to define the block.",
             Optional = true,
             Access = GH_ParamAccess.list
           },
          ParamRelevance.Primary),

          new ParamDefinition(
            new Param_ModelUnitSystem()
            {
              Name = "Units",
              NickName = "U",
              Description = "Units used to define the block.",
              Optional = true,
            },
            ParamRelevance.Secondary),

          new ParamDefinition(
            new Param_String()
            {
              Name = "Name",
              NickName = "N",
              Description = $"The name of the block definition.",
              Optional = true,
            },
            ParamRelevance.Primary),

          new ParamDefinition(
            new Param_String()
            {
              Name = "Notes",
              NickName = "Nt",
              Description = $"The description of the block definition.",
              Optional = true,
            },
            ParamRelevance.Secondary),

          new ParamDefinition(
            new Param_String()
            {
              Name = "URL",
              NickName = "U",
              Description = $"The URL or hyperlink of the definition.",
              Optional = true,
            },
            ParamRelevance.Secondary),

          new ParamDefinition(
            new Param_String()
            {
              Name = "URL Description",
              NickName = "Ud",
              Description = $"The description of the URL or hyperlink of the definition.",
              Optional = true,
            },
            ParamRelevance.Secondary),
      };

      // The outputs mirror the inputs. Objects is a hidden list output.
      outputs = new[]
      {
          new ParamDefinition(
          new Param_ModelInstanceDefinition()
          {
            Name = "Block Definition",
            NickName = "Bd",
            Description = "Model Block Definition",
          },
          ParamRelevance.Binding),

          new ParamDefinition(
           new Param_ModelObject()
           {
             Name = "Objects",
             NickName = "O",
             Description = "Model objects used to define the block.",
             Access = GH_ParamAccess.list,
             Hidden = true,
           },
          ParamRelevance.Primary),

          new ParamDefinition(
            new Param_ModelUnitSystem()
            {
              Name = "Units",
              NickName = "U",
              Description = "Units used to define the block.",
            },
            ParamRelevance.Secondary),

          new ParamDefinition(
            new Param_String()
            {
              Name = "Name",
              NickName = "N",
              Description = $"The name of the block definition.",
            },
            ParamRelevance.Primary),

          new ParamDefinition(
            new Param_String()
            {
              Name = "Notes",
              NickName = "Nt",
              Description = $"The description of the block definition.",
            },
            ParamRelevance.Secondary),

          new ParamDefinition(
            new Param_String()
            {
              Name = "URL",
              NickName = "U",
              Description = $"The URL or hyperlink of the definition.",
            },
            ParamRelevance.Secondary),

          new ParamDefinition(
            new Param_String()
            {
              Name = "URL Description",
              NickName = "Ud",
              Description = $"The description of the URL or hyperlink of the definition.",
            },
            ParamRelevance.Secondary),
      };
    }
  }
}
