/*
 * Gets or sets the attributes of a model object: one optional existing object plus eight optional
 * attribute inputs, with an output for the object and one for each attribute. When any attribute
 * input carries a value, the existing object's attributes (or a blank set) are copied, overridden
 * by the supplied values and rebuilt into a new model object. Otherwise the incoming object passes
 * through and is only split into its attributes. SolveInstance walks both parameter arrays with an
 * incrementing index, so its read and write order must match the array order exactly.
 */
using System;
using System.Drawing;

using Rhino.DocObjects;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Objects
{
  public class Component_ModelObject : ZuiComponent
  {
    /// <summary>
    /// Order is significant: SolveInstance reads these by position, Geometry second through Render
    /// last. Every input is optional so any subset can be wired.
    /// </summary>
    private static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelObject
      {
        Name = "Object",
        NickName = "O",
        Description = "Model Object",
        Optional = true,
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_Geometry
      {
        Name = "Geometry",
        NickName = "G",
        Description = "Geometry",
        Optional = true,
        Hidden = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "Name",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelLayer
      {
        Name = "Layer",
        NickName = "L",
        Description = "Layer",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ObjectVisibility()
      {
        Name = "Visibility",
        NickName = "V",
        Description = "Visibility",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ObjectDisplay()
      {
        Name = "Display",
        NickName = "Ds",
        Description = "Display Attributes",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ObjectDrafting()
      {
        Name = "Drafting",
        NickName = "Dr",
        Description = "Drafting Attributes",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ObjectSectionStyle()
      {
        Name = "Section",
        NickName = "S",
        Description = "Section Attributes",
        Optional = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ObjectRender()
      {
        Name = "Render",
        NickName = "R",
        Description = "Render Attributes",
        Optional = true,
      }, ParamRelevance.Primary),
    };
    /// <summary>
    /// Mirrors the input order; SolveInstance writes outputs by the same incrementing index.
    /// </summary>
    private static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelObject
      {
        Name = "Object",
        NickName = "O",
        Description = "Model Object",
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_Geometry
      {
        Name = "Geometry",
        NickName = "G",
        Description = "Geometry",
        Hidden = true,
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "Name",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelLayer
      {
        Name = "Layer",
        NickName = "L",
        Description = "Layer",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ObjectVisibility()
      {
        Name = "Visibility",
        NickName = "V",
        Description = "Visibility",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ObjectDisplay()
      {
        Name = "Display",
        NickName = "Ds",
        Description = "Display Attributes",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ObjectDrafting()
      {
        Name = "Drafting",
        NickName = "Dr",
        Description = "Drafting Attributes",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ObjectSectionStyle()
      {
        Name = "Section",
        NickName = "S",
        Description = "Section Attributes",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ObjectRender()
      {
        Name = "Render",
        NickName = "R",
        Description = "Render Attributes",
      }, ParamRelevance.Primary),
    };

    public override GH_Exposure Exposure => GH_Exposure.primary;
    public override Guid ComponentGuid => new Guid("{d7071c97-bc7f-4966-beba-b7110064eebf}");
    protected override Bitmap Icon => Resources.ModelObject_24x24;
    public Component_ModelObject() : base(
      "Model Object",
      "Object",
      "Get or set the model object's attributes, such as its layer, linetype, display color, etc.",
      ModuleOptions.ComponentsCategory,
      ModuleOptions.ObjectsSubcategory)
    { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;
      // Only this read can end the solve. The empty blocks below ignore each result, so the later
      // null checks alone decide what each input contributes.
      if(!TryGetData(DA, inputs[index++].Param.Name, out ModelObject modelObject))
        return;
      if(!TryGetData(DA, inputs[index++].Param.Name, out IGH_GeometricGoo geometry)) { }
      if(!TryGetData(DA, inputs[index++].Param.Name, out string name)) { }
      if(!TryGetData(DA, inputs[index++].Param.Name, out ModelLayer layer)) { }
      if(!TryGetData(DA, inputs[index++].Param.Name, out ObjectVisibility visibility)) { }
      if(!TryGetData(DA, inputs[index++].Param.Name, out ObjectDisplay display)) { }
      if(!TryGetData(DA, inputs[index++].Param.Name, out ObjectDrafting drafting)) { }
      if(!TryGetData(DA, inputs[index++].Param.Name, out ObjectSectionStyle sectionStyle)) { }
      if(!TryGetData(DA, inputs[index++].Param.Name, out ObjectRender render)) { }
      try
      {
        // Something must exist to build from: an existing object or new geometry. This flag later
        // gates only the Object output.
        bool valid = !(modelObject is null) || !(geometry is null);
        // With no attribute input carrying a value, no rebuild happens and the outputs simply
        // deconstruct the incoming object.
        if(AnyHasValue(geometry, name, layer, visibility, display, drafting, render, sectionStyle))
        {
          // Only a remark; construction still proceeds from a blank attribute set.
          if(!valid)
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, $"Assign a shape to the 'Geometry' input to create a new object,\r\nor use the 'Object' input to modify an existing one.");
          }
          // Null, empty or whitespace names skip validation. An empty string is not null, so it is
          // still assigned below. A non-blank invalid name stops the solve before any output is
          // set.
          if(!string.IsNullOrWhiteSpace(name) && !ModelComponent.IsValidComponentName(name))
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{name}' is not a valid object name.");
            return;
          }

          // Starting from the existing attributes means inputs left unwired keep the object's
          // current values instead of being cleared.
          var attributes = modelObject?.ToAttributes() ?? new ModelObject.Attributes();
          if(!(name is null))
            attributes.Name = (ModelContentName) name;
          if(!(geometry is null))
            attributes.Geometry = geometry;
          if(!(layer is null))
            attributes.Layer = layer;
          if(!(visibility is null))
            attributes.Visibility = visibility;
          if(!(display is null))
            attributes.Display = display;
          if(!(drafting is null))
            attributes.Drafting = drafting;
          if(!(render is null))
            attributes.Render = render;
          // The section style input is stored as its Value through an explicit cast, unlike the
          // other attributes, which are assigned as they are.
          if(!(sectionStyle is null))
            attributes.SectionStyle = (ObjectSectionStyle.Value) sectionStyle;

          // The as cast yields null if ToModelData returns anything other than a ModelObject,
          // which makes every output below null.
          modelObject = attributes.ToModelData() as ModelObject;
        }

        index = 0;
        // When there is neither an object nor geometry, the Object output is null. The other
        // outputs use null-conditional access, so a null object gives null attributes.
        TrySetData(DA, outputs[index++].Param.Name, () => valid ? modelObject : null);
        TrySetData(DA, outputs[index++].Param.Name, () => modelObject?.Geometry);
        TrySetData(DA, outputs[index++].Param.Name, () => modelObject?.Name);
        TrySetData(DA, outputs[index++].Param.Name, () => modelObject?.Layer);
        TrySetData(DA, outputs[index++].Param.Name, () => modelObject?.Visibility);
        TrySetData(DA, outputs[index++].Param.Name, () => modelObject?.Display);
        TrySetData(DA, outputs[index++].Param.Name, () => modelObject?.Drafting);
        TrySetData(DA, outputs[index++].Param.Name, () => modelObject?.SectionStyle);
        TrySetData(DA, outputs[index++].Param.Name, () => modelObject?.Render);
      }
      catch(Exception e)
      {
        // Any exception from the rebuild or the output writes is reported as a warning carrying
        // its message instead of propagating out of the solve.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, e.Message);
      }
    }
  }
}
