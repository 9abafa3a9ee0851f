/*
 * Builds or edits a box texture mapping. An optional incoming mapping is turned into editable
 * attributes, or fresh attributes are created when there is none. The mapping type is then forced
 * to box mapping, and every other supplied input overrides its field. Inputs that are not supplied
 * keep the incoming values. A supplied box is reduced to an offset, size and rotation relative to
 * the world XY plane. The attributes are then turned back into a mapping, and every output reads
 * from that single result, so the outputs report the final state rather than echoing the inputs.
 * VariableParameterMaintenance gives the integer Projection and Texture Space inputs named choices
 * taken from the Rhino enums.
 */
using System;

using System.Drawing;

using System.Linq;


using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render.Params;

using Grasshopper.Rhinoceros;
using static Grasshopper.Rhinoceros.ModelData;
using Grasshopper.Rhinoceros.Render;

using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;
using Rhino.ApplicationSettings;
using Grasshopper.Kernel.Types;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_TextureMappingBox : ZuiComponent
  {
    #region Params
    /// <summary>
    /// SolveInstance reads these by position, so the order is part of the contract. Every input is
    /// optional, so the component can also start from nothing.
    /// </summary>
    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelTextureMapping
      {
        Name = "Texture Mapping",
        NickName = "Tm",
        Description = "The object texture mapping",
        Optional = true,
      }, ParamRelevance.Binding),

      new ParamDefinition(new Param_Integer
      {
        Name = "Channel",
        NickName = "Ch",
        Description = "The mapping channel",
        Optional = true,
      }, ParamRelevance.Secondary),

      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "The name of the texture mapping",
        Optional = true,
      }, ParamRelevance.Secondary),

      new ParamDefinition(new Param_Box
      {
        Name = "Box",
        NickName = "B",
        Description = "The box geometry used to define the extents of the mapping",
        Optional = true,
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean
      {
        Name = "Capped",
        NickName = "C",
        Description = "If true, the box is treated as a finite capped box",
        Optional = true,
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer
      {
        Name = "Projection",
        NickName = "P",
        Description =
          "Projection type: \r\n" +
          $"{(int) Projection.ClosestPoint:D}) Closest Point\r\n" +
          $"{(int) Projection.Ray:D}) Ray",
        Optional = true,
      }, ParamRelevance.Secondary),

      new ParamDefinition(new Param_Integer
      {
        Name = "Texture Space",
        NickName = "Ts",
        Description =
        "Texture space: \r\n" +
          $"{(int) TextureSpace.Single:D}) Single\r\n" +
          $"{(int) TextureSpace.Divided:D}) Divided",
        Optional = true,
      }, ParamRelevance.Secondary),
    };

    /// <summary>
    /// The Box output is hidden by default, and it only gets a value when the mapping's geometry is
    /// a Box.
    /// </summary>
    static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
            new ParamDefinition(new Param_ModelTextureMapping
            {
              Name = "Texture Mapping",
              NickName = "Tm",
              Description = "The object texture mapping",
            }, ParamRelevance.Binding),

      new ParamDefinition(new Param_Integer
      {
        Name = "Channel",
        NickName = "Ch",
        Description = "The mapping channel",
      }, ParamRelevance.Secondary),

      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "The name of the texture mapping",
      }, ParamRelevance.Secondary),

      new ParamDefinition(new Param_Box
      {
        Name = "Box",
        NickName = "B",
        Description = "The box geometry used to define the extents of the mapping",
        Hidden = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean
      {
        Name = "Capped",
        NickName = "C",
        Description = "If true, the box is treated as a finite capped box",
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer
      {
        Name = "Projection",
        NickName = "P",
        Description =
          "Projection type: \r\n" +
          $"{(int) Projection.ClosestPoint:D}) Closest Point\r\n" +
          $"{(int) Projection.Ray:D}) Ray",
      }, ParamRelevance.Secondary),

      new ParamDefinition(new Param_Integer
      {
        Name = "Texture Space",
        NickName = "Ts",
        Description =
        "Texture space: \r\n" +
          $"{(int) TextureSpace.Single:D}) Single\r\n" +
          $"{(int) TextureSpace.Divided:D}) Divided",
      }, ParamRelevance.Secondary),
    };

    #endregion

    #region ---- properties ----
    /// <summary>
    /// Gets the component's exposure in the Component tab palette.
    /// To hide a component, change this value to GH_Exposure.hidden.
    /// </summary>
    public override GH_Exposure Exposure => GH_Exposure.septenary;

    /// <summary>Gets the unique ID for this component. Do not change this ID after release.</summary>
    public override Guid ComponentGuid => new Guid("{3264cc34-e628-49c3-b8b2-a2321b46763f}");

    /// <summary>
    /// When Icon field is overridden, returns an icon (24x24 pixels).
    /// </summary>
    protected override Bitmap Icon => Resources.UVMapping_Box_24x24;
    #endregion

    /// <summary>
    /// Initializes a new instance of the Component_TextureMappingBox class.
    /// </summary>
    public Component_TextureMappingBox()
      : base(
        "Box Texture Mapping",
        "Box Mapping",
        $"Modify or inspect the attributes of a box texture mapping",
        ModuleOptions.ComponentsCategory,
        ModuleOptions.ObjectRenderAttributes)
    { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    #region ---- variable IO ----
    /// <summary>
    /// Looks each input up by name and skips it when it is absent (index -1) or is not an integer
    /// parameter. Clearing before adding keeps repeated calls from piling up duplicate named
    /// values.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      var find_projection_param = Params.IndexOfInputParam("Projection");
      if (find_projection_param >= 0)
      {
        var primitive_param = Params.Input[find_projection_param] as Param_Integer;
        if (primitive_param != null)
        {
          primitive_param.ClearNamedValues();
          primitive_param.AddNamedValue("Closest Point", (int) Rhino.Render.Projection.ClosestPoint);
          primitive_param.AddNamedValue("Ray", (int) Rhino.Render.Projection.Ray);
        }
      }

      var find_texture_space_param = Params.IndexOfInputParam("Texture Space");
      if (find_texture_space_param >= 0)
      {
        var primitive_param = Params.Input[find_texture_space_param] as Param_Integer;
        if (primitive_param != null)
        {
          primitive_param.ClearNamedValues();
          primitive_param.AddNamedValue("Single", (int)Rhino.Render.TextureSpace.Single);
          primitive_param.AddNamedValue("Divided", (int)Rhino.Render.TextureSpace.Divided);
        }
      }
    }
    #endregion

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;

      // Every value is read as nullable, so "not supplied" can be told apart from a real value. A
      // false result stops the solve before anything is set.
      if (!TryGetData(DA, inputs[i++].Param.Name, out ModelTextureMapping textureMapping)) return;
      if (!TryGetData(DA, inputs[i++].Param.Name, out int? channel)) return;
      if (!TryGetData(DA, inputs[i++].Param.Name, out string name)) return;
      if (!TryGetData(DA, inputs[i++].Param.Name, out Box? box)) return;
      if (!TryGetData(DA, inputs[i++].Param.Name, out bool? capped)) return;
      if (!TryGetData(DA, inputs[i++].Param.Name, out Projection? projection)) return;
      if (!TryGetData(DA, inputs[i++].Param.Name, out TextureSpace? textureSpace)) return;

      if (projection.HasValue)
      {
        // Rejects integers that are not defined in the enum. It also rejects any defined value
        // that orders before ClosestPoint, so only ClosestPoint and the values after it are
        // accepted.
        if (!Enum.IsDefined(typeof(Rhino.Render.Projection), projection) || projection < Rhino.Render.Projection.ClosestPoint)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The projection type is invalid.");
          return;
        }
      }
      // Texture space only has to be a defined enum value. There is no lower-bound check here.
      if (textureSpace.HasValue && !Enum.IsDefined(typeof(Rhino.Render.TextureSpace), textureSpace))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The texture space value is invalid.");
        return;
      }

      // Starting from the incoming mapping's attributes keeps any field that no input overrides.
      // Any mapping type that comes in leaves as a box mapping.
      var new_attr = textureMapping?.ToAttributes() ?? new ModelTextureMapping.Attributes();
      new_attr.MappingType = Rhino.Render.TextureMappingType.BoxMapping;

      // Each field is only overwritten when its input carried a value, so unset inputs keep the
      // incoming or default value.
      if (name is not null)         new_attr.Name = (ModelContentName) name;
      if (channel.HasValue)         new_attr.Channel = channel;
      if (capped.HasValue)          new_attr.Capped = capped;
      if (projection.HasValue)      new_attr.Projection = projection;
      if (textureSpace.HasValue)    new_attr.TextureSpace = textureSpace;

      if (box.HasValue)
      {
        var b = box.Value;
        // Moving the base plane to the box centre keeps the box in place but centres its
        // intervals. For example, an X interval of [0,4] becomes [-2,2], so the transform's
        // translation is the centre.
        b.RepositionBasePlane(b.Center);
        // Maps the box's frame onto world XY. Decomposing that transform yields the offset and
        // rotation the mapping stores.
        var tx = Transform.PlaneToPlane(b.Plane, Plane.WorldXY);
        tx.DecomposeTextureMapping(out var translation, out var scale, out var rotation);
        new_attr.XYZOffset = translation;
        // The decomposed scale is discarded. The size comes from the interval lengths instead, so
        // [-2,2] gives 4.
        new_attr.XYZSize = new Vector3d(b.X.Length, b.Y.Length, b.Z.Length);
        new_attr.XYZRotation = rotation;
      }

      // The 'as' cast yields null if the result is not a ModelTextureMapping, and the
      // null-conditional outputs below then stay empty.
      textureMapping = new_attr.ToModelData() as ModelTextureMapping;

      i = 0;
      TrySetData(DA, outputs[i++].Param.Name, () => textureMapping);
      TrySetData(DA, outputs[i++].Param.Name, () => textureMapping?.Channel);
      TrySetData(DA, outputs[i++].Param.Name, () => textureMapping?.Name);
      // The geometry is only reported when it really is a Box. Any other geometry gives a null Box
      // output.
      TrySetData(DA, outputs[i++].Param.Name, () => textureMapping?.Geometry is Box ? (Box?) textureMapping.Geometry : null);
      TrySetData(DA, outputs[i++].Param.Name, () => textureMapping?.Capped);
      TrySetData(DA, outputs[i++].Param.Name, () => textureMapping?.Projection);
      TrySetData(DA, outputs[i++].Param.Name, () => textureMapping?.TextureSpace);
    }
  }
}
