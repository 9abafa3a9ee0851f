/*
 * Builds an OCS texture mapping, either from scratch or by editing an incoming one, and outputs
 * the result with its name and plane. SolveInstance reads the inputs in the order of the static
 * inputs array and copies the incoming mapping's attributes, or starts from fresh ones. It forces
 * the mapping type, texture space, capping, projection and channel. It can then replace the name
 * and derive offset and rotation from a plane, build a new mapping, and hand its parts to the
 * outputs defined by the static outputs array.
 */
namespace IOComponents.Rhinoceros.Render
{
  using System.Drawing;

  using Grasshopper.Kernel;
  using Grasshopper.Kernel.Parameters;
  using static Grasshopper.Rhinoceros.ModelData;
  using Grasshopper.Rhinoceros.Render;
  using Grasshopper.Rhinoceros.Render.Params;

  using Rhino.Geometry;
  using Rhino.Render;

  using IOComponents.Properties;

  /// <summary>
  /// Provides a component for modifying a OCS texture mapping.
  /// </summary>
  /// <seealso cref="ZuiComponent" />
  public class Component_TextureMappingOCS : ZuiComponent
  {
    #region Fields

    /// <summary>
    /// Input definitions shared by every instance; SolveInstance reads them by position, so this
    /// order must match the order of the TryGetData calls and their out types. All three are
    /// optional, so an empty input leaves that part of the mapping unchanged.
    /// </summary>
    private static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition
      (
        new Param_ModelTextureMapping
        {
          Name = "Texture Mapping",
          NickName = "Tm",
          Description = "The object texture mapping",
          Optional = true,
        },
        ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_String
        {
          Name = "Name",
          NickName = "N",
          Description = "The name of the texture mapping",
          Optional = true,
        },
        ParamRelevance.Secondary
      ),
      new ParamDefinition
      (
        new Param_Plane
        {
          Name = "Plane",
          NickName = "P",
          Description = "The plane used to define the coordinate system of the OCS mapping",
          Optional = true,
        },
        ParamRelevance.Primary
      ),
    };

    /// <summary>
    /// Output definitions in the order SolveInstance writes them; the Plane output hides its
    /// preview.
    /// </summary>
    private static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition
      (
        new Param_ModelTextureMapping
        {
          Name = "Texture Mapping",
          NickName = "Tm",
          Description = "The object texture mapping",
        },
        ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_String
        {
          Name = "Name",
          NickName = "N",
          Description = "The name of the texture mapping",
        },
        ParamRelevance.Secondary
      ),
      new ParamDefinition
      (
        new Param_Plane
        {
          Name = "Plane",
          NickName = "P",
          Description = "The plane used to define the coordinate system of the OCS mapping",
          Hidden = true,
        },
        ParamRelevance.Primary
      ),
    };

    #endregion Fields

    #region Constructors

    /// <summary>
    /// All metadata is fixed here; the component has no per-instance state beyond what the base
    /// class keeps.
    /// </summary>
    public Component_TextureMappingOCS() : base
    (
      name: "OCS Texture Mapping",
      nickname: "OCS Mapping",
      description: "Modify or inspect the attributes of an OCS texture mapping",
      category: ModuleOptions.ComponentsCategory,
      subCategory: ModuleOptions.ObjectRenderAttributes
    )
    {
    }

    #endregion Constructors

    #region ZuiComponent

    /// <summary>
    /// Gets the GUID of the component.
    /// </summary>
    public override System.Guid ComponentGuid
    {
      get
      {
        // This value identifies the component type, so changing it makes saved definitions lose
        // track of it.
        return new System.Guid("{b5f498a5-6136-4823-afdb-6b6f0d2a853a}");
      }
    }

    /// <summary>
    /// Gets the expouse level for the component.
    /// </summary>
    public override GH_Exposure Exposure
    {
      get
      {
        return GH_Exposure.septenary | GH_Exposure.obscure;
      }
    }

    /// <summary>
    /// Gets the icon.
    /// </summary>
    protected override Bitmap Icon
    {
      get
      {
        return Resources.UVMapping_OCS_24x24;
      }
    }

    /// <summary>
    /// Gets the input parameter definition of the component.
    /// </summary>
    protected override ParamDefinition[] Inputs
    {
      get
      {
        return Component_TextureMappingOCS.inputs;
      }
    }

    /// <summary>
    /// Gets the output parameter definition of the component.
    /// </summary>
    protected override ParamDefinition[] Outputs
    {
      get
      {
        return Component_TextureMappingOCS.outputs;
      }
    }

    #endregion ZuiComponent

    /// <summary>
    /// Executes the component operation.
    /// </summary>
    /// <param name="DA"><see cref="IGH_DataAccess"/> object that is used to retrieve inputs and store outputs.</param>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var inputIndex = 0;

      // Each read advances inputIndex, so the name looked up is the next definition in the inputs
      // array; a failed read returns early and no output is set for this solution.
      if (!this.TryGetData(DA, Component_TextureMappingOCS.inputs[inputIndex++].Param.Name, out ModelTextureMapping textureMapping)) return;
      if (!this.TryGetData(DA, Component_TextureMappingOCS.inputs[inputIndex++].Param.Name, out string name)) return;
      if (!this.TryGetData(DA, Component_TextureMappingOCS.inputs[inputIndex++].Param.Name, out Plane? plane)) return;

      // Editing works on a copy of the incoming attributes, or on new default attributes when the
      // Texture Mapping input is empty, so the rest of the method has the same path in both cases.
      var modelTextureMappingInfo = textureMapping?.ToAttributes() ?? new ModelTextureMapping.Attributes();
      // These four values are set on every run, whatever the incoming mapping held, so the result
      // is always an object-space OCS mapping with closest-point projection and no capping.
      modelTextureMappingInfo.MappingType = TextureMappingType.OcsMapping;
      modelTextureMappingInfo.TextureSpace = TextureSpace.ObjectSpace;
      modelTextureMappingInfo.Capped = false;
      modelTextureMappingInfo.Projection = Projection.ClosestPoint;

      // No Channel input exists here, so the channel is always reset to the OCS mapping channel
      // ID.
      modelTextureMappingInfo.Channel = ModelTextureMapping.OCSMappingChannelID;

      if (name != null)
        modelTextureMappingInfo.Name = name;

      // The transform maps the given plane onto world XY, and its decomposition gives the offset
      // and rotation. For a plane at origin (5,0,0) with world axes, the transform is a
      // translation by (-5,0,0), so that translation becomes the offset and there is no rotation.
      if (plane.HasValue)
      {
        var mappingTransform = Transform.PlaneToPlane(plane.Value, Plane.WorldXY);

        mappingTransform.DecomposeTextureMapping(out Vector3d OCSOffset, out Vector3d OCSSize, out Vector3d OCSRotation);

        modelTextureMappingInfo.XYZOffset = OCSOffset;
        // The decomposed size is discarded; an OCS mapping always gets unit size, unlike the
        // planar components, which size from their geometry.
        modelTextureMappingInfo.XYZSize = new Vector3d(1, 1, 1);
        modelTextureMappingInfo.XYZRotation = OCSRotation;
      }

      // The cast yields null if ToModelData returns some other type, which is why every output
      // lambda below uses null-conditional access.
      textureMapping = (modelTextureMappingInfo.ToModelData() as ModelTextureMapping);

      var outputIndex = 0;

      // Outputs are passed as lambdas and written in the same order as the outputs array; the
      // plane is read back from the new mapping's Geometry rather than echoed from the input.
      this.TrySetData(DA, Component_TextureMappingOCS.outputs[outputIndex++].Param.Name, () => textureMapping);
      this.TrySetData(DA, Component_TextureMappingOCS.outputs[outputIndex++].Param.Name, () => textureMapping?.Name);
      this.TrySetData(DA, Component_TextureMappingOCS.outputs[outputIndex++].Param.Name, () => textureMapping?.Geometry as Plane?);
    }
  }
}
