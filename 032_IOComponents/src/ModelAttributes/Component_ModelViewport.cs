/*
 * Creates or modifies a Rhino viewport description from a name, a view, a display mode and a
 * construction plane, then outputs the viewport and its parts. The result counts as valid when an
 * existing viewport or a name is supplied. When inputs beyond the binding one are present, the
 * existing viewport's attributes, or fresh ones, are overlaid with the supplied inputs and turned
 * back into a viewport. Otherwise the incoming viewport passes through unchanged.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using System.Drawing;
using System.Linq;

namespace IOComponents.ModelAttributes
{
  public class Component_ModelViewport : ZuiComponent
  {
    /// <summary>
    /// SolveInstance reads these by index, so their order must match the output array slot for
    /// slot.
    /// </summary>
    private static readonly ParamDefinition[] inputs = new ParamDefinition[5]
    {
      new ParamDefinition(new Param_ModelViewport { Name = "Viewport", NickName = "Vp", Description = "The Rhino viewport", Optional = true }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "The name of the viewport", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelView { Name = "View", NickName = "V", Description = "The view orientation", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelDisplayMode { Name = "Display Mode", NickName = "Dm", Description = "The viewport's display mode", Optional = true }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Plane { Name = "CPlane", NickName = "P", Description = "The viewport's construction plane", Optional = true }, ParamRelevance.Secondary),
    };
    
    private static readonly ParamDefinition[] outputs = new ParamDefinition[5]
    {
      new ParamDefinition(new Param_ModelViewport { Name = "Viewport", NickName = "Vp", Description = "The Rhino viewport" }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "The name of the viewport" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelView { Name = "View", NickName = "V", Description = "The view orientation", Hidden = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelDisplayMode { Name = "Display Mode", NickName = "Dm", Description = "The view's display mode" }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Plane { Name = "CPlane", NickName = "P", Description = "The view's construction plane", Hidden = true }, ParamRelevance.Secondary),
    };

    public override GH_Exposure Exposure => GH_Exposure.primary;

    public override System.Guid ComponentGuid => new System.Guid("{d79e5455-9dc8-4ecb-9fa2-fe511258841e}");

    protected override Bitmap Icon => UIUtility.LoadSVG("ViewportAttributes");

    public Component_ModelViewport()
      : base("Model Viewport", "Model Viewport", "Model Viewport", ModuleOptions.ComponentsCategory, ModuleOptions.ViewportsSubcategory)
    {
    }


    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var i = 0;
      // If either of these reads fails, the solve stops and no outputs are set.
      if (!TryGetData(DA, inputs[i++].Param.Name, out GH_ModelViewport viewport))
        return;
      if (!TryGetData(DA, inputs[i++].Param.Name, out string name))
        return;
      TryGetData(DA, inputs[i++].Param.Name, out ViewportInfo view);
      TryGetData(DA, inputs[i++].Param.Name, out GH_ModelDisplayMode displayMode);
      TryGetData(DA, inputs[i++].Param.Name, out Plane? cPlane);

      // Without a viewport or a name nothing identifies the result, so the Viewport output will be
      // null even though attributes may still be built.
      var valid = viewport != null || name != null;
      
      // Attributes are edited only when parameters beyond the binding input are shown. With only
      // the binding input, the viewport is passed through as it arrived.
      if (Params.Input.Count > 1)
      {
        // The remark appears only when some input carries data but neither a viewport nor a name
        // was given.
        if (!valid && Params.Input.Any(x => x.DataType != GH_ParamData.@void))
          AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, $"Assign a text to 'Name' input in order to create a new viewport.");
        
        // An invalid name is rejected with an error before any attributes are built, and no
        // outputs are set.
        if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid viewport name.");
          return;
        }
        
        var attributes = viewport?.ToAttributes() ?? new GH_ModelViewport.Attributes();
        attributes.Name = name ?? attributes.Name;
        // A supplied view replaces the old one and takes the viewport's name as its title.
        // Otherwise the existing view is kept.
        attributes.View = view != null ? new GH_ModelView(view, attributes.Name) : attributes.View;
        attributes.DisplayMode = displayMode ?? attributes.DisplayMode;
        // Falls back to the world XY plane when neither the input nor the existing attributes
        // provide a plane.
        attributes.ConstructionPlane = cPlane ?? attributes.ConstructionPlane ?? Plane.WorldXY;
        // If ToGoo does not yield a GH_ModelViewport, the as-cast leaves viewport null, and every
        // output below becomes null.
        viewport = attributes.ToGoo() as GH_ModelViewport;
      }

      var i1 = 0;
      // The viewport itself is withheld when the result is not valid, while the part outputs still
      // read from viewport, which may be null.
      TrySetData(DA, outputs[i1++].Param.Name, () => valid ? viewport : null);
      TrySetData(DA, outputs[i1++].Param.Name, () => viewport?.Name);
      TrySetData(DA, outputs[i1++].Param.Name, () => viewport?.View);
      TrySetData(DA, outputs[i1++].Param.Name, () => viewport?.DisplayMode);
      TrySetData(DA, outputs[i1++].Param.Name, () => viewport?.ConstructionPlane);
    }
  }
}
