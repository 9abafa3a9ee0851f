/*
 * Defines a hidden, obsolete Grasshopper component that reads a model object, a viewport and a
 * display mode, then outputs the object as model data built from its attributes. Its parameters
 * live in static arrays that SolveInstance steps through by index, in the same way as the other
 * components in this folder.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Model.Params;

namespace IOComponents.Rhinoceros.Objects
{
  /// <summary>
  /// The Obsolete attribute makes the compiler warn wherever code references this class, and the
  /// hidden exposure below keeps it off the Grasshopper toolbar.
  /// </summary>
  [Obsolete]
  public class Component_ObjectViewportOverrides : ZuiComponent
  {
    /// <summary>
    /// Object is required while Viewport and Display Mode are optional, and SolveInstance reads
    /// them in this order by each entry's Name.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ModelObject()
      {
        Name = "Object",
        NickName = "O",
        Description = "Model Object"
      }),
      new ParamDefinition(new Param_ModelStandardViewport()
      {
        Name = "Viewport",
        NickName = "V",
        Description = "Viewport where to apply the overrides",
        Optional = true
      }),
      new ParamDefinition(new Param_ObjectDisplayMode()
      {
        Name = "Display Mode",
        NickName = "Dm",
        Description = "Mode to apply to the corresponding viewport",
        Optional = true
      }, ParamRelevance.Primary)
    };

    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelObject()
      {
        Name = "Object",
        NickName = "O",
        Description = "Model Object"
      }),
      new ParamDefinition(new Param_ModelStandardViewport()
      {
        Name = "Viewport",
        NickName = "V",
        Description = "Viewport where to apply the overrides"
      }),
      new ParamDefinition(new  Param_ObjectDisplayMode()
      {
        Name = "Display Mode",
        NickName = "Dm",
        Description = "Mode applied to the corresponding viewport"
      }, ParamRelevance.Primary)
    };

    public override GH_Exposure Exposure
    {
      get
      {
        return GH_Exposure.hidden;
      }
    }

    /// <summary>
    /// Saved Grasshopper definitions find this class through this GUID, so it must not change even
    /// though the component is hidden.
    /// </summary>
    public override Guid ComponentGuid
    {
      get
      {
        return new Guid("{fbfb5053-dc87-4b5e-a1bd-26c71b9eda55}");
      }
    }

    protected override Bitmap Icon
    {
      get
      {
        return BitmapExtension.LoadSVG("DisplayModeAttribute");
      }
    }

    public Component_ObjectViewportOverrides()
      : base("Viewport Overrides", "Overrides", "Per viewport overrides.", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectDisplayAttributes)
    {
    }

    protected override ZuiComponent.ParamDefinition[] Inputs
    {
      get
      {
        return Component_ObjectViewportOverrides.inputs;
      }
    }

    protected override ZuiComponent.ParamDefinition[] Outputs
    {
      get
      {
        return Component_ObjectViewportOverrides.outputs;
      }
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Only a failed read of the Object input stops the solve; the viewport and display mode
      // reads ignore their result.
      int inputIndex = 0;
      Grasshopper.Rhinoceros.Model.ModelObject modelObject;
      if (!this.TryGetData<Grasshopper.Rhinoceros.Model.ModelObject>(DA, Component_ObjectViewportOverrides.inputs[inputIndex++].Param.Name, out modelObject))
        return;
      Grasshopper.Rhinoceros.Display.ModelViewport modelViewport;
      this.TryGetData<Grasshopper.Rhinoceros.Display.ModelViewport>(DA, Component_ObjectViewportOverrides.inputs[inputIndex++].Param.Name, out modelViewport);
      Grasshopper.Rhinoceros.Display.ModelDisplayMode modelDisplayMode;
      this.TryGetData<Grasshopper.Rhinoceros.Display.ModelDisplayMode>(DA, Component_ObjectViewportOverrides.inputs[inputIndex++].Param.Name, out modelDisplayMode);
      // A null object falls back to a default attributes record, so the Object output still gets
      // model data to convert.
      Grasshopper.Rhinoceros.Model.ModelObject.Attributes attributes = modelObject?.ToAttributes() ?? new Grasshopper.Rhinoceros.Model.ModelObject.Attributes();
      // Outputs are written in the outputs array's order: Object, then Viewport, then Display
      // Mode.
      int outputIndex = 0;
      this.TrySetData<Grasshopper.Rhinoceros.ModelData>(DA, Component_ObjectViewportOverrides.outputs[outputIndex++].Param.Name, () => attributes.ToModelData());
      this.TrySetData<Grasshopper.Rhinoceros.Display.ModelViewport>(DA, Component_ObjectViewportOverrides.outputs[outputIndex++].Param.Name, () => (Grasshopper.Rhinoceros.Display.ModelViewport) null);
      this.TrySetData<Grasshopper.Rhinoceros.Display.ModelDisplayMode>(DA, Component_ObjectViewportOverrides.outputs[outputIndex++].Param.Name, () => (Grasshopper.Rhinoceros.Display.ModelDisplayMode) null);
    }
  }
}
