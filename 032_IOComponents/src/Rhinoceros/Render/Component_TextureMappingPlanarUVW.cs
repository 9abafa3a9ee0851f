/*
 * Builds a planar UVW texture mapping, either from scratch or by editing an incoming one, and
 * outputs the mapping with its channel, name, box and projection. VariableParameterMaintenance
 * gives the Projection input named values for the two projection choices. SolveInstance reads the
 * five inputs in the order of the static inputs array and rejects an undefined projection. It
 * copies the incoming mapping's attributes, or starts from fresh ones, and forces a capped plane
 * mapping in object space. A supplied channel, name, projection or box overrides the matching
 * attribute, and the box gives offset, rotation and all three sizes before a new mapping is built
 * and split into the outputs.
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
  /// Provides a component for modifying a planar UVW texture mapping.
  /// </summary>
  /// <seealso cref="ZuiComponent" />
  public class Component_TextureMappingPlanarUVW : ZuiComponent
  {
    #region Fields

    /// <summary>
    /// Input definitions shared by every instance; SolveInstance reads them by position, so this
    /// order must match its TryGetData calls and their out types. Each input is optional, and an
    /// empty input keeps the incoming or default value.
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
        new Param_Box
        {
          Name = "Box",
          NickName = "B",
          Description = "The geometry used to define the extents of the mapping",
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
    /// Output definitions in the order SolveInstance writes them; the Box output hides its preview.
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
        new Param_Box
        {
          Name = "Box",
          NickName = "B",
          Description = "The geometry used to define the extents of the mapping",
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

    public Component_TextureMappingPlanarUVW() : base
    (
      name: "Planar UVW Texture Mapping",
      nickname: "Planar UVW Mapping",
      description: "Modify or inspect the attributes of a planar UVW texture mapping",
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
        return new System.Guid("{480edd68-8988-4ef8-aec5-957fcd88f481}");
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
        return Resources.UVMapping_PlanarUVW_24x24;
      }
    }

    /// <summary>
    /// Gets the input parameter definition of the component.
    /// </summary>
    protected override ParamDefinition[] Inputs
    {
      get
      {
        return Component_TextureMappingPlanarUVW.inputs;
      }
    }

    /// <summary>
    /// Gets the output parameter definition of the component.
    /// </summary>
    protected override ParamDefinition[] Outputs
    {
      get
      {
        return Component_TextureMappingPlanarUVW.outputs;
      }
    }

    /// <summary>
    /// This is a component routine. It is used to ensure that variable parameters and their control are up to date.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      // The input is found by its name rather than its position; nothing happens if it is missing
      // or is not an integer parameter.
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
      if (!this.TryGetData(DA, Component_TextureMappingPlanarUVW.inputs[inputIndex++].Param.Name, out ModelTextureMapping textureMapping)) return;
      if (!this.TryGetData(DA, Component_TextureMappingPlanarUVW.inputs[inputIndex++].Param.Name, out int? channel)) return;
      if (!this.TryGetData(DA, Component_TextureMappingPlanarUVW.inputs[inputIndex++].Param.Name, out string name)) return;
      if (!this.TryGetData(DA, Component_TextureMappingPlanarUVW.inputs[inputIndex++].Param.Name, out Box? box)) return;
      if (!this.TryGetData(DA, Component_TextureMappingPlanarUVW.inputs[inputIndex++].Param.Name, out Projection? projection)) return;

      // An integer that names no Projection member, or one below ClosestPoint, produces a warning
      // and ends the solution with no outputs set. An empty Projection input skips the check.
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
      // Capping is forced on here; apart from using a box instead of a rectangle, this is the one
      // attribute default that differs from the planar UV component.
      modelTextureMappingInfo.Capped = true;

      if (name != null)
        modelTextureMappingInfo.Name = name;

      // Channel and projection are set only when supplied, so otherwise the incoming mapping's
      // values, or the defaults, remain.
      if (channel.HasValue)
        modelTextureMappingInfo.Channel = channel;

      if (projection.HasValue)
        modelTextureMappingInfo.Projection = projection;

      // Offset and rotation come from mapping the box's centered base plane onto world XY, and the
      // size comes from the box's three edge lengths.
      if (box.HasValue)
      {
        // Box is a struct, so repositioning the plane works on this copy and leaves box.Value as
        // it was for the size below.
        var boxPlane = box.Value;
        // Moving the base plane to the box center makes the offset describe the center rather than
        // a corner.
        boxPlane.RepositionBasePlane(boxPlane.Center);
        // For a world-aligned box spanning (0,0,0) to (4,2,3), the centered plane has origin
        // (2,1,1.5), so the transform is a translation by (-2,-1,-1.5) with no rotation.
        var mappingTransform = Transform.PlaneToPlane(boxPlane.Plane, Plane.WorldXY);

        mappingTransform.DecomposeTextureMapping(out Vector3d OCSOffset, out Vector3d OCSSize, out Vector3d OCSRotation);

        modelTextureMappingInfo.XYZOffset = OCSOffset;
        // The decomposed size is ignored; that box gives size (4,2,3), with Z taken from the box
        // depth instead of the fixed 1 used for a rectangle.
        modelTextureMappingInfo.XYZSize = new Vector3d(box.Value.X.Length, box.Value.Y.Length, box.Value.Z.Length);
        modelTextureMappingInfo.XYZRotation = OCSRotation;
      }

      // The cast yields null if ToModelData returns some other type, hence the null-conditional
      // access in every output lambda.
      textureMapping = (modelTextureMappingInfo.ToModelData() as ModelTextureMapping);

      var outputIndex = 0;

      // Outputs are written in the order of the outputs array, and each value is read back from
      // the new mapping rather than echoed from the inputs.
      this.TrySetData(DA, Component_TextureMappingPlanarUVW.outputs[outputIndex++].Param.Name, () => textureMapping);
      this.TrySetData(DA, Component_TextureMappingPlanarUVW.outputs[outputIndex++].Param.Name, () => textureMapping?.Channel);
      this.TrySetData(DA, Component_TextureMappingPlanarUVW.outputs[outputIndex++].Param.Name, () => textureMapping?.Name);
      this.TrySetData(DA, Component_TextureMappingPlanarUVW.outputs[outputIndex++].Param.Name, () => textureMapping?.Geometry as Box?);
      this.TrySetData(DA, Component_TextureMappingPlanarUVW.outputs[outputIndex++].Param.Name, () => textureMapping?.Projection);
    }
  }
}
