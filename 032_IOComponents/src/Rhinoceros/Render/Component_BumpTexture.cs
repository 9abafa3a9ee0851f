/*
 * Creates or edits Rhino bump textures (crosshatch, dot, grit, hatch, leather grain, speckle) as a
 * Grasshopper component. SolveInstance reads Texture, Name and Bump Type, checks them, takes the
 * bump type from the incoming texture's content type through BumpTypeOf, and lets an explicit Bump
 * Type override it. It then maps that type to a content UUID and builds a new render texture or
 * converts the existing one before writing all three outputs. VariableParameterMaintenance
 * attaches readable names to the Bump Type input. The static parameter arrays are read by
 * position, so their order has to match SolveInstance.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.DocObjects;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_BumpTexture : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
    public override Guid ComponentGuid => new Guid("{f4264fc1-9fd6-419e-acd5-66707ba101a1}");
    protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderBumpTexture_24x24;

    public Component_BumpTexture()
    : base("Bump Texture"
          , "Bump Texture"
          , "Create a bump texture. Includes crosshatch, dot, grit, hatch, leather grain, and speckle bump texture types"
          , ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
    {
    }

    /// <summary>
    /// Shared by every instance of the component. SolveInstance reads these by position (Texture,
    /// Name, Bump Type), so reordering entries changes which value each read receives.
    /// </summary>
    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
        new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture", Optional = true }, ParamRelevance.Binding),
        new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "Name", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Integer() { Name = "Bump Type", NickName = "Bt", Description = "Bump Type: \r\n"
            + $"{BumpTextureType.Hatch:D}) Hatch\r\n"
            + $"{BumpTextureType.Crosshatch:D}) Crosshatch\r\n"
            + $"{BumpTextureType.Dot:D}) Dot\r\n"
            + $"{BumpTextureType.Grit:D}) Grit\r\n"
            + $"{BumpTextureType.Leather:D}) Leather Grain\r\n"
            + $"{BumpTextureType.Speckle:D}) Speckle", Optional = true }, ParamRelevance.Primary)
    };

    static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
        new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture" }, ParamRelevance.Binding),
        new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "Name" }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Integer() { Name = "Bump Type", NickName = "Bt", Description = "Bump Type: \r\n"
            + $"{BumpTextureType.Hatch:D}) Hatch\r\n"
            + $"{BumpTextureType.Crosshatch:D}) Crosshatch\r\n"
            + $"{BumpTextureType.Dot:D}) Dot\r\n"
            + $"{BumpTextureType.Grit:D}) Grit\r\n"
            + $"{BumpTextureType.Leather:D}) Leather Grain\r\n"
            + $"{BumpTextureType.Speckle:D}) Speckle" }, ParamRelevance.Primary)
    };

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// Named values are cleared first so that repeated maintenance calls do not add duplicates. The
    /// input is looked up by name, and a negative index (input not present) skips the step.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();
      var index = Params.IndexOfInputParam("Bump Type");
      if (index >= 0 && Params.Input[index] is Param_Integer p)
      {
        p.ClearNamedValues();
        p.AddNamedValue("Hatch", (int)BumpTextureType.Hatch);
        p.AddNamedValue("Crosshatch", (int)BumpTextureType.Crosshatch);
        p.AddNamedValue("Dot", (int)BumpTextureType.Dot);
        p.AddNamedValue("Grit", (int)BumpTextureType.Grit);
        p.AddNamedValue("Leather Grain", (int)BumpTextureType.Leather);
        p.AddNamedValue("Speckle", (int)BumpTextureType.Speckle);
      }
    }

    // The bump type of a texture's content type; None for a texture of another kind.
    static BumpTextureType BumpTypeOf(Guid typeId)
    {
      if (typeId == ContentUuids.CrossHatchBumpTexture) { return BumpTextureType.Crosshatch; }
      else if (typeId == ContentUuids.GritBumpTexture) { return BumpTextureType.Grit; }
      else if (typeId == ContentUuids.HatchBumpTexture) { return BumpTextureType.Hatch; }
      else if (typeId == ContentUuids.LeatherBumpTexture) { return BumpTextureType.Leather; }
      else if (typeId == ContentUuids.DotBumpTexture) { return BumpTextureType.Dot; }
      else if (typeId == ContentUuids.SpeckleBumpTexture) { return BumpTextureType.Speckle; }
      return BumpTextureType.None;
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;
      if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderTexture texture)) { return; }
      TryGetData(DA, inputs[index++].Param.Name, out string name);
      TryGetData(DA, inputs[index++].Param.Name, out BumpTextureType? bumpType);

      var _type = BumpTextureType.None;
      // Reference comparison between a texture and a string: it is false only when both are null,
      // so valid means that at least one of Texture or Name was supplied.
      var valid = (object) texture != (object) name;

      if (Params.Input.Count > 1)
      {
        if (!valid)
        {
          // This is reached only with no texture and no name, so the first test always holds here
          // and the component stops with a remark instead of building an unnamed texture.
          if (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0)
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
            return;
          }
        }
        // A supplied name must pass the model-component naming rules before anything is created or
        // renamed.
        if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
          return;
        }
      }

      // This is the create-or-modify path. Without a name or bump type, the input texture passes
      // through unchanged to the output block below.
      if (AnyHasValue(name, bumpType))
      {
        // An incoming texture must already be a bump texture. Its type becomes the default, which
        // a Bump Type input can then replace.
        if (texture is ModelRenderTexture)
        {
          _type = BumpTypeOf(texture.AsRenderTexture().TypeId);
          if (_type == BumpTextureType.None)
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"The input texture is not a valid bump texture type.");
            return;
          }
        }
        if (bumpType != null)
        {
          // Enum.IsDefined accepts None as well. A None value passes this check, and the step
          // below then ends the solve without output.
          if (Enum.IsDefined(typeof(BumpTextureType), bumpType)) { _type = bumpType.Value; }
          else
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{bumpType}' is not a valid bump type texture value.");
            return;
          }
        }
        if (_type == BumpTextureType.None) { return; }

        // Editing starts from the incoming texture's attributes, so unspecified properties are
        // kept. Otherwise it starts from fresh attributes.
        var attr = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();
        if (name != null) { attr.Name = name; }

        var uuid = Guid.Empty;
        // The reverse of BumpTypeOf. Any value without a case leaves uuid empty and ends the
        // solve.
        switch (_type)
        {
          case BumpTextureType.Crosshatch: uuid = ContentUuids.CrossHatchBumpTexture; break;
          case BumpTextureType.Hatch: uuid = ContentUuids.HatchBumpTexture; break;
          case BumpTextureType.Dot: uuid = ContentUuids.DotBumpTexture; break;
          case BumpTextureType.Grit: uuid = ContentUuids.GritBumpTexture; break;
          case BumpTextureType.Leather: uuid = ContentUuids.LeatherBumpTexture; break;
          case BumpTextureType.Speckle: uuid = ContentUuids.SpeckleBumpTexture; break;
        }

        if (uuid == Guid.Empty) { return; }

        // A fresh texture of the chosen type is created when none exists. A type change creates
        // new content of the target type and carries the old texture's data across with MatchData.
        // A matching type keeps the existing content.
        if (attr.RenderTexture is null)
        {
          attr.RenderTexture = RenderContentType.NewContentFromTypeId(uuid) as RenderTexture;
        }
        else if (attr.RenderTexture.TypeId != uuid)
        {
          var copy = RenderContentType.NewContentFromTypeId(uuid) as RenderTexture;
          copy.MatchData(attr.RenderTexture);
          attr.RenderTexture = copy;
        }

        texture = attr.ToModelData() as ModelRenderTexture;
      }

      if (texture is ModelRenderTexture)
      {
        // Pass-through case: with no edit made, the reported type comes from the texture's own
        // content type and may be None.
        if (_type == BumpTextureType.None) { _type = BumpTypeOf(texture.AsRenderTexture().TypeId); }

        int outIndex = 0;
        // When valid is false (neither Texture nor Name given, but a Bump Type was), the Texture
        // and Bump Type outputs are null. The Name output still reports texture.Name.
        TrySetData(DA, outputs[outIndex++].Param.Name, () => !valid ? null : texture);
        TrySetData(DA, outputs[outIndex++].Param.Name, () => texture.Name);
        TrySetData(DA, outputs[outIndex++].Param.Name, () => !valid ? null : ((int?)_type));
      }
    }
  }
}
