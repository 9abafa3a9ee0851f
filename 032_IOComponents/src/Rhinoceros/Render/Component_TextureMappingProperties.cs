/*
 * A Grasshopper component that takes a texture mapping and optional overrides for its channel,
 * name, XYZ position, rotation and size, and its UVW offset, repeat and rotation. It writes each
 * override that is supplied into an attributes copy, rebuilds the mapping from that copy, and then
 * outputs the mapping together with each of its properties. The static constructor builds the
 * input and output parameter tables once. SolveInstance reads the inputs and writes the outputs by
 * walking those tables with a running index. The order of the tables must therefore match the
 * order of the reads and writes in SolveInstance.
 */
using System;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render.Params;
using System.Collections.Generic;
using System.Drawing;
using Rhino;
using Rhino.Geometry;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_TextureMappingProperties : ZuiComponent
  {
    /// <summary>
    /// Thirteen input definitions, built once by the static constructor and shared by every
    /// instance of the component; the index of each entry is the position SolveInstance reads it
    /// from.
    /// </summary>
    static readonly ZuiComponent.ParamDefinition[] inputs;
    /// <summary>
    /// Thirteen output definitions, built alongside the inputs; SolveInstance writes them strictly
    /// in array order.
    /// </summary>
    static readonly ZuiComponent.ParamDefinition[] outputs;

    public override GH_Exposure Exposure => GH_Exposure.septenary;
    /// <summary>
    /// Grasshopper identifies this component type in saved definitions by this GUID, so it must
    /// stay fixed for existing files to keep loading.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{5ead0d13-aa74-4bd4-bd8e-2ed388fa9224}");
    protected override Bitmap Icon => IOComponents.Properties.Resources.UVMapping_Adjustment_24x24;

    public Component_TextureMappingProperties()
      : base("Texture Mapping Properties", "Mapping Properties", "Modify or inspect the UVW and XYZ transformations of a texture mapping", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectRenderAttributes)
    {
    }

    /// <summary>
    /// Returns the shared static tables rather than per-instance copies, so any change to a
    /// definition affects every instance.
    /// </summary>
    protected override ZuiComponent.ParamDefinition[] Inputs => inputs;
    protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Each read below increments inputIndex, so the Nth read takes the name of the Nth entry in
      // inputs; inserting or reordering a definition without moving its read shifts every later
      // value into the wrong variable.
      int inputIndex = 0;
      ModelTextureMapping textureMapping;
      // The mapping is the Binding input; when it cannot be read, the solve stops here and no
      // outputs are set for this iteration.
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out textureMapping))
        return;
      int? channel;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out channel);
      string name;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out name);
      Point3d? position;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out position);
      double? rotationX;
      // Angle inputs go through TryGetRadians instead of TryGetData, since these parameters are
      // declared as angle parameters that use degrees.
      TryGetRadians(DA, inputs[inputIndex++].Param.Name, out rotationX);
      double? rotationY;
      TryGetRadians(DA, inputs[inputIndex++].Param.Name, out rotationY);
      double? rotationZ;
      TryGetRadians(DA, inputs[inputIndex++].Param.Name, out rotationZ);
      Vector3d? size;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out size);
      Vector3d? offset;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out offset);
      Vector3d? repeat;
      TryGetData(DA, inputs[inputIndex++].Param.Name, out repeat);
      double? rotationU;
      TryGetRadians(DA, inputs[inputIndex++].Param.Name, out rotationU);
      double? rotationV;
      TryGetRadians(DA, inputs[inputIndex++].Param.Name, out rotationV);
      double? rotationW;
      TryGetRadians(DA, inputs[inputIndex++].Param.Name, out rotationW);
      // Rebuilding happens only when at least one value, the incoming mapping included, is
      // present; otherwise textureMapping keeps whatever was read and falls through to the null
      // check.
      if (ZuiComponent.AnyHasValue(textureMapping, channel, name, position, rotationX, rotationY, rotationZ, size, offset, repeat, rotationU, rotationV, rotationW))
      {
        // Starts from the incoming mapping's attributes so that properties not overridden are
        // kept; a null mapping yields fresh default attributes instead.
        ModelTextureMapping.Attributes attributes = textureMapping?.ToAttributes() ?? new ModelTextureMapping.Attributes();
        if (channel.HasValue)
          attributes.Channel = channel;
        if (name != null)
          attributes.Name = (ModelContentName) name;
        if (position.HasValue)
          attributes.XYZOffset = new Vector3d?(position.Value - Point3d.Origin);
        // The three axis angles share one vector, so they are merged component by component
        // instead of being replaced as a whole.
        if (ZuiComponent.AnyHasValue(rotationX, rotationY, rotationZ))
        {
          Vector3d? xyzRotation = attributes.XYZRotation;
          // Seeds the merge with the existing rotation, or with zero when none exists. For
          // example, an existing rotation of (0.1, 0.2, 0.3) with only Rotation Y = 1.0 supplied
          // becomes (0.1, 1.0, 0.3).
          Vector3d vector3d = xyzRotation.HasValue ? xyzRotation.GetValueOrDefault() : Vector3d.Zero;
          if (rotationX.HasValue)
            vector3d.X = rotationX.Value;
          if (rotationY.HasValue)
            vector3d.Y = rotationY.Value;
          if (rotationZ.HasValue)
            vector3d.Z = rotationZ.Value;
          // Written back as a new nullable value because the local vector is a struct copy, so
          // setting its components above did not touch the attributes.
          attributes.XYZRotation = new Vector3d?(vector3d);
        }
        if (size.HasValue)
          attributes.XYZSize = size;
        if (offset.HasValue)
          attributes.UVWOffset = offset;
        if (repeat.HasValue)
          attributes.UVWRepeat = repeat;
        // Same component-wise merge as the XYZ rotation, with U, V and W going into the X, Y and Z
        // slots of the UVW rotation vector.
        if (ZuiComponent.AnyHasValue(rotationU, rotationV, rotationW))
        {
          Vector3d? uvwRotation = attributes.UVWRotation;
          Vector3d vector3d = uvwRotation.HasValue ? uvwRotation.GetValueOrDefault() : Vector3d.Zero;
          if (rotationU.HasValue)
            vector3d.X = rotationU.Value;
          if (rotationV.HasValue)
            vector3d.Y = rotationV.Value;
          if (rotationW.HasValue)
            vector3d.Z = rotationW.Value;
          attributes.UVWRotation = new Vector3d?(vector3d);
        }
        // A result that is not a ModelTextureMapping leaves textureMapping null, and the check
        // below then skips every output.
        textureMapping = attributes.ToModelData() as ModelTextureMapping;
      }
      if (textureMapping == null)
        return;
      int outputIndex = 0;
      // Each output value is passed as a lambda, so it is evaluated inside TrySetData; like the
      // inputs, outputIndex has to follow the order of the outputs array.
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => textureMapping);
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => textureMapping.Channel);
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => textureMapping.Name);
      // The Position output receives the stored XYZ offset vector, which is the inverse of the
      // point-to-vector conversion made on input.
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => textureMapping.XYZOffset);
      // Each rotation output projects one component of the rotation vector, giving an empty
      // double? when the mapping has no rotation set.
      TrySetRadians(DA, outputs[outputIndex++].Param.Name, () =>
      {
        Vector3d? xyzRotation = textureMapping.XYZRotation;
        return xyzRotation.HasValue ? new double?(xyzRotation.GetValueOrDefault().X) : new double?();
      });
      TrySetRadians(DA, outputs[outputIndex++].Param.Name, () =>
      {
        Vector3d? xyzRotation = textureMapping.XYZRotation;
        return xyzRotation.HasValue ? new double?(xyzRotation.GetValueOrDefault().Y) : new double?();
      });
      TrySetRadians(DA, outputs[outputIndex++].Param.Name, () =>
      {
        Vector3d? xyzRotation = textureMapping.XYZRotation;
        return xyzRotation.HasValue ? new double?(xyzRotation.GetValueOrDefault().Z) : new double?();
      });
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => textureMapping.XYZSize);
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => textureMapping.UVWOffset);
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => textureMapping.UVWRepeat);
      // The U, V and W outputs read the X, Y and Z components of UVWRotation, matching how the
      // inputs were stored.
      TrySetRadians(DA, outputs[outputIndex++].Param.Name, () =>
      {
        Vector3d? uvwRotation = textureMapping.UVWRotation;
        return uvwRotation.HasValue ? new double?(uvwRotation.GetValueOrDefault().X) : new double?();
      });
      TrySetRadians(DA, outputs[outputIndex++].Param.Name, () =>
      {
        Vector3d? uvwRotation = textureMapping.UVWRotation;
        return uvwRotation.HasValue ? new double?(uvwRotation.GetValueOrDefault().Y) : new double?();
      });
      TrySetRadians(DA, outputs[outputIndex++].Param.Name, () =>
      {
        Vector3d? uvwRotation = textureMapping.UVWRotation;
        return uvwRotation.HasValue ? new double?(uvwRotation.GetValueOrDefault().Z) : new double?();
      });
    }

    /// <summary>
    /// Runs once before the component type is first used and fills both shared tables; the entries
    /// are in the exact order SolveInstance reads and writes them.
    /// </summary>
    static Component_TextureMappingProperties()
    {
      // Only the first input, the Binding mapping, is required; all twelve property inputs are
      // Optional, so each one that is left unconnected leaves its value unchanged.
      Component_TextureMappingProperties.inputs = new ZuiComponent.ParamDefinition[13]
      {
        new ZuiComponent.ParamDefinition(new Param_ModelTextureMapping()
        {
          Name = "Texture Mapping",
          NickName = "Tm",
          Description = "The object texture mapping"
        }, ZuiComponent.ParamRelevance.Binding),
        new ZuiComponent.ParamDefinition(new Param_Integer()
        {
          Name = "Channel",
          NickName = "Ch",
          Description = "The mapping channel",
          Optional = true
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_String()
        {
          Name = "Name",
          NickName = "N",
          Description = "The name of the texture mapping",
          Optional = true
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Point()
        {
          Name = "Position",
          NickName = "P",
          Description = "Position of the texture mapping in XYZ directions (model units)",
          Optional = true
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation X",
          NickName = "Rx",
          Description = "Rotation around the X-axis",
          Optional = true,
          AngleParameter = true,
          UseDegrees = true,
          Minimum = 0.0,
          Maximum = 1.0,
          Validate = Param_Number.Validator.Wrap
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation Y",
          NickName = "Ry",
          Description = "Rotation around the Y-axis",
          Optional = true,
          AngleParameter = true,
          UseDegrees = true,
          Minimum = 0.0,
          Maximum = 1.0,
          Validate = Param_Number.Validator.Wrap
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation Z",
          NickName = "Rz",
          Description = "Rotation around the Z-axis",
          Optional = true,
          AngleParameter = true,
          UseDegrees = true,
          Minimum = 0.0,
          Maximum = 1.0,
          Validate = Param_Number.Validator.Wrap
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new IOComponents.Rhinoceros.Params.Param_SizeVector()
        {
          Name = "Size",
          NickName = "S",
          Description = "Size of the texture mapping in XYZ directions (model units)",
          Optional = true
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Vector()
        {
          Name = "Offset",
          NickName = "O",
          Description = "Offset the texture mapping in UVW directions",
          Optional = true
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new IOComponents.Rhinoceros.Params.Param_SizeVector()
        {
          Name = "Repeat",
          NickName = "Rp",
          Description = "Repeat the texture mapping in UVW directions",
          Optional = true
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation U",
          NickName = "Ru",
          Description = "Rotation around the U-axis",
          Optional = true,
          AngleParameter = true,
          UseDegrees = true,
          Minimum = 0.0,
          Maximum = 1.0,
          Validate = Param_Number.Validator.Wrap
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation V",
          NickName = "Rv",
          Description = "Rotation around the V-axis",
          Optional = true,
          AngleParameter = true,
          UseDegrees = true,
          Minimum = 0.0,
          Maximum = 1.0,
          Validate = Param_Number.Validator.Wrap
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation W",
          NickName = "Rw",
          Description = "Rotation around the W-axis",
          Optional = true,
          AngleParameter = true,
          UseDegrees = true,
          Minimum = 0.0,
          Maximum = 1.0,
          Validate = Param_Number.Validator.Wrap
        }, ZuiComponent.ParamRelevance.Primary)
      };
      // The output table mirrors the inputs name for name and in the same order, but without the
      // Optional flags or the angle range and validator settings.
      Component_TextureMappingProperties.outputs = new ZuiComponent.ParamDefinition[13]
      {
        new ZuiComponent.ParamDefinition(new Param_ModelTextureMapping()
        {
          Name = "Texture Mapping",
          NickName = "Tm",
          Description = "The object texture mapping"
        }, ZuiComponent.ParamRelevance.Binding),
        new ZuiComponent.ParamDefinition(new Param_Integer()
        {
          Name = "Channel",
          NickName = "Ch",
          Description = "The mapping channel"
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_String()
        {
          Name = "Name",
          NickName = "N",
          Description = "The name of the texture mapping"
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Point()
        {
          Name = "Position",
          NickName = "P",
          Description = "The position of the texture mapping in XYZ directions (model units)"
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation X",
          NickName = "Rx",
          Description = "Rotation around the X-axis",
          AngleParameter = true,
          UseDegrees = true
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation Y",
          NickName = "Ry",
          Description = "Rotation around the Y-axis",
          AngleParameter = true,
          UseDegrees = true
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation Z",
          NickName = "Rz",
          Description = "Rotation around the Z-axis",
          AngleParameter = true,
          UseDegrees = true
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new IOComponents.Rhinoceros.Params.Param_SizeVector()
        {
          Name = "Size",
          NickName = "S",
          Description = "Size of the texture mapping in XYZ directions (model units)"
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Vector()
        {
          Name = "Offset",
          NickName = "O",
          Description = "Offset the texture mapping in UVW directions"
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new IOComponents.Rhinoceros.Params.Param_SizeVector()
        {
          Name = "Repeat",
          NickName = "Rp",
          Description = "Repeat the texture mapping in UVW directions"
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation U",
          NickName = "Ru",
          Description = "Rotation around the U-axis",
          AngleParameter = true,
          UseDegrees = true
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation V",
          NickName = "Rv",
          Description = "Rotation around the V-axis",
          AngleParameter = true,
          UseDegrees = true
        }, ZuiComponent.ParamRelevance.Primary),
        new ZuiComponent.ParamDefinition(new Param_Number()
        {
          Name = "Rotation W",
          NickName = "Rw",
          Description = "Rotation around the W-axis",
          AngleParameter = true,
          UseDegrees = true
        }, ZuiComponent.ParamRelevance.Primary)
      };
    }
  }
}
