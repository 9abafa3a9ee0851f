/*
 * Builds a planar UV texture mapping, either from scratch or by editing an incoming one, and
 * outputs the mapping with its channel, name, rectangle and projection.
 * VariableParameterMaintenance gives the Projection input named values for the two projection
 * choices. SolveInstance reads the five inputs in the order of the static inputs array and rejects
 * an undefined projection. It then copies the incoming mapping's attributes, or starts from fresh
 * ones, and forces a plane mapping in object space without capping. Any channel, name, projection
 * or rectangle supplied overrides the matching attribute before a new mapping is built and split
 * into the outputs.
 */
namespace IOComponents.Rhinoceros.Render
{
  using System;
  using System.Drawing;

  using Grasshopper.Kernel;
  using Grasshopper.Kernel.Parameters;
  using Grasshopper.Kernel.Types;
  using static Grasshopper.Rhinoceros.ModelData;
  using Grasshopper.Rhinoceros.Render;
  using Grasshopper.Rhinoceros.Render.Params;

  using Rhino.Geometry;
  using Rhino.Render;

  using IOComponents.Properties;

  /// <summary>
  /// Provides a component for modifying a planar UV texture mapping.
  /// </summary>
  /// <seealso cref="ZuiComponent" />
  public class Component_TextureMappingPlanarUV : ZuiComponent
  {
    #region Fields

    /// <summary>
    /// Input definitions shared by every instance; SolveInstance reads them by position, so this
    /// order must match its TryGetData calls and their out types. Each input is optional, and an
    /// empty input keeps the value from the incoming mapping, or the default when there is none.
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
        new Param_Integer
        {
          Name = "Channel",
          NickName = "Ch",
          Description = "The mapping channel",
          Optional = true,
        },
        ParamRelevance.Secondary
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
        new Param_Rectangle
        {
          Name = "Rectangle",
          NickName = "R",
          Description = "The planar geometry used to define the extents of the mapping",
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Integer
        {
          Name = "Projection",
          NickName = "P",
          Description = string.Concat
          (
            "Projection type: \r\n",
            $"{Projection.ClosestPoint:D}) Closest Point\r\n",
            $"{Projection.Ray:D}) Ray"
          ),
          Optional = true,
        },
        ParamRelevance.Secondary
      ),
    };

    /// <summary>
    /// Output definitions in the order SolveInstance writes them; the Rectangle output hides its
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
        new Param_Integer
        {
          Name = "Channel",
          NickName = "Ch",
          Description = "The mapping channel",
        },
        ParamRelevance.Secondary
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
        new Param_Rectangle
        {
          Name = "Rectangle",
          NickName = "R",
          Description = "The planar geometry used to define the extents of the mapping",
          Hidden = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Integer
        {
          Name = "Projection",
          NickName = "P",
          Description = string.Concat
          (
            "Projection type: \r\n",
            $"{Projection.ClosestPoint:D}) Closest Point\r\n",
            $"{Projection.Ray:D}) Ray"
          ),
        },
        ParamRelevance.Secondary
      ),
    };

    #endregion Fields

    #region Constructors

    public Component_TextureMappingPlanarUV() : base
    (
      name: "Planar UV Texture Mapping",
      nickname: "Planar UV Mapping",
      description: "Modify or inspect the attributes of a planar UV texture mapping",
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
        return new System.Guid("{0859397b-8f41-4855-a69a-23783088c8d6}");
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
        return Resources.UVMapping_PlanarUV_24x24;
      }
    }

    /// <summary>
    /// Gets the input parameter definition of the component.
    /// </summary>
    protected override ParamDefinition[] Inputs
    {
      get
      {
        return Component_TextureMappingPlanarUV.inputs;
      }
    }

    /// <summary>
    /// Gets the output parameter definition of the component.
    /// </summary>
    protected override ParamDefinition[] Outputs
    {
      get
      {
        return Component_TextureMappingPlanarUV.outputs;
      }
    }

    /// <summary>
    /// This is a component routine. It is used to ensure that variable parameters and their control are up to date.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      // The input is found by its name rather than its position, and nothing is done if no input
      // of that name exists or if it is not an integer parameter.
      var inputIndex = this.Params.IndexOfInputParam("Projection");

      if (inputIndex >= 0)
      {
        if (this.Params.Input[inputIndex] is Param_Integer projectionsInput)
        {
          // Clearing first means repeated maintenance calls replace the two named values instead
          // of adding duplicates.
          projectionsInput.ClearNamedValues();

          projectionsInput.AddNamedValue("Closest Point", (int)Projection.ClosestPoint);
          projectionsInput.AddNamedValue("Ray", (int)Projection.Ray);
        }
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

      // Each read advances inputIndex to the next definition; a failed read returns early, so no
      // output is set for this solution.
      if (!this.TryGetData(DA, Component_TextureMappingPlanarUV.inputs[inputIndex++].Param.Name, out ModelTextureMapping textureMapping)) return;
      if (!this.TryGetData(DA, Component_TextureMappingPlanarUV.inputs[inputIndex++].Param.Name, out int? channel)) return;
      if (!this.TryGetData(DA, Component_TextureMappingPlanarUV.inputs[inputIndex++].Param.Name, out string name)) return;
      if (!this.TryGetData(DA, Component_TextureMappingPlanarUV.inputs[inputIndex++].Param.Name, out Rectangle3d? rectangle)) return;
      if (!this.TryGetData(DA, Component_TextureMappingPlanarUV.inputs[inputIndex++].Param.Name, out Projection? projection)) return;

      // An integer that names no Projection member, or one below ClosestPoint, produces a warning
      // and ends the solution before any output is set. An empty Projection input skips this check
      // entirely.
      if (projection.HasValue)
      {
        if ((!Enum.IsDefined(typeof(Projection), projection)) || (projection < Projection.ClosestPoint))
        {
          this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The projection type is invalid.");
          return;
        }
      }

      // Editing works on a copy of the incoming attributes, or on new default attributes when the
      // Texture Mapping input is empty.
      var modelTextureMappingInfo = textureMapping?.ToAttributes() ?? new ModelTextureMapping.Attributes();
      modelTextureMappingInfo.MappingType = TextureMappingType.PlaneMapping;
      modelTextureMappingInfo.TextureSpace = TextureSpace.ObjectSpace;
      // These three values are forced on every run; capping is off here, while the planar UVW
      // component turns it on.
      modelTextureMappingInfo.Capped = false;

      if (name != null)
        modelTextureMappingInfo.Name = name;

      // Channel and projection are set only when supplied, so otherwise the incoming mapping's
      // values, or the defaults, remain.
      if (channel.HasValue)
        modelTextureMappingInfo.Channel = channel;

      if (projection.HasValue)
        modelTextureMappingInfo.Projection = projection;

      // Offset and rotation come from mapping the rectangle's centered plane onto world XY, and
      // the size comes from the rectangle's edge lengths.
      if (rectangle.HasValue)
      {
        // Rectangle3d is a struct, so recentring works on this copy and leaves rectangle.Value as
        // it was for the size below.
        var rectPlane = rectangle.Value;
        // Moving the plane origin to the rectangle's center makes the offset describe the center
        // rather than a corner.
        rectPlane.RecenterPlane(rectPlane.Center);
        // For a world-aligned rectangle from (0,0,0) to (4,2,0), the centered plane has origin
        // (2,1,0), so the transform translates by (-2,-1,0) with no rotation.
        var mappingTransform = Transform.PlaneToPlane(rectPlane.Plane, Plane.WorldXY);

        mappingTransform.DecomposeTextureMapping(out Vector3d OCSOffset, out Vector3d OCSSize, out Vector3d OCSRotation);

        modelTextureMappingInfo.XYZOffset = OCSOffset;
        // The decomposed size is ignored; that 4 by 2 rectangle gives size (4,2,1), with Z fixed
        // at 1 because a rectangle has no depth.
        modelTextureMappingInfo.XYZSize = new Vector3d(rectangle.Value.X.Length, rectangle.Value.Y.Length, 1);
        modelTextureMappingInfo.XYZRotation = OCSRotation;
      }

      // The cast yields null if ToModelData returns some other type, hence the null-conditional
      // access in every output lambda.
      textureMapping = (modelTextureMappingInfo.ToModelData() as ModelTextureMapping);

      var outputIndex = 0;

      // Outputs are written in the order of the outputs array, and each value is read back from
      // the new mapping rather than echoed from the inputs.
      this.TrySetData(DA, Component_TextureMappingPlanarUV.outputs[outputIndex++].Param.Name, () => textureMapping);
      this.TrySetData(DA, Component_TextureMappingPlanarUV.outputs[outputIndex++].Param.Name, () => textureMapping?.Channel);
      this.TrySetData(DA, Component_TextureMappingPlanarUV.outputs[outputIndex++].Param.Name, () => textureMapping?.Name);
      this.TrySetData(DA, Component_TextureMappingPlanarUV.outputs[outputIndex++].Param.Name, () => textureMapping?.Geometry as Rectangle3d?);
      this.TrySetData(DA, Component_TextureMappingPlanarUV.outputs[outputIndex++].Param.Name, () => textureMapping?.Projection);
    }
  }
}
