/*
 * Lists the lights of the current Rhino document, filtered by name and layer match text, and sorts
 * them by light style into one combined output and five per-style outputs. SolveInstance first
 * turns the layer filter into a set of layer indices, then filters the light table and gives each
 * output the lights whose style equals that output's tag. The Rhino event handlers registered in
 * AddModelHandlers all lead to ObjectTableEvent or OnLayerTableEvent. Those two expire the
 * solution through DocumentModified only when a changed light or layer could match the current
 * filter data. ObjectsInFlux keeps the events tied to a replace from being handled twice.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Rhinoceros.Model.Params;
using ZuiComponent = IOComponents.ZuiComponent;

namespace IOComponents.Rhinoceros.Query
{
  public class QueryRenderLights : QueryContent
  {
    public override Guid ComponentGuid => new Guid("{BC42E6E8-5A56-41EB-9E25-D326AA490C82}");
    public override GH_Exposure Exposure => GH_Exposure.secondary;
    protected override System.Drawing.Bitmap Icon => Properties.Resources.QueryLights_24x24;

    public QueryRenderLights() : base("Query Model Lights", "Lights", "Query a Rhino document for all available lights", ModuleOptions.ComponentsCategory, ModuleOptions.RenderSubcategory) { }

    #region inputs/outputs
    /// <summary>
    /// Both filters are optional. SolveInstance reads them in this order through inputs[i++], and
    /// the event handlers cast Params.Input[0] and Params.Input[1], so the order here must stay as
    /// it is.
    /// </summary>
    private static readonly ZuiComponent.ParamDefinition[] inputs = new[]
    {
      new ZuiComponent.ParamDefinition(new Param_MatchText { Name = "Name", NickName = "N", Description = "Name filter. Right-click on this parameter to set the matching method.", Optional = true }),
      new ZuiComponent.ParamDefinition(new Param_MatchText { Name = "Layer", NickName = "L", Description = "An optional layer name filter. Right-click on this parameter to set the matching method.", Optional = true })
    };
    protected override ZuiComponent.ParamDefinition[] Inputs => inputs;

    /// <summary>
    /// Each Tag is the LightStyle an output keeps, and LightStyle.None marks the combined Lights
    /// output. Only Lights is Primary, and the per-style outputs are Secondary.
    /// </summary>
    private static readonly ZuiComponent.ParamDefinition[] outputs = new[]
    {
      new ZuiComponent.ParamDefinition(new Param_ModelObject { Name = "Lights", NickName = "L", Description = "The resultant list of available lights in the model.", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Primary, LightStyle.None),
      new ZuiComponent.ParamDefinition(new Param_ModelObject { Name = "Directional Light", NickName = "Dl", Description = "The resultant list of available directional lights in the model.", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Secondary, LightStyle.WorldDirectional),
      new ZuiComponent.ParamDefinition(new Param_ModelObject { Name = "Linear Light", NickName = "Ll", Description = "The resultant list of available linear lights in the model.", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Secondary, LightStyle.WorldLinear),
      new ZuiComponent.ParamDefinition(new Param_ModelObject { Name = "Point Light", NickName = "Pl", Description = "The resultant list of available point lights in the model.", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Secondary, LightStyle.WorldPoint),
      new ZuiComponent.ParamDefinition(new Param_ModelObject { Name = "Rectangular Light", NickName = "Rl", Description = "The resultant list of available rectangular lights in the model.", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Secondary, LightStyle.WorldRectangular),
      new ZuiComponent.ParamDefinition(new Param_ModelObject { Name = "Spotlight", NickName = "S", Description = "The resultant list of available spotlights in the model.", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Secondary, LightStyle.WorldSpot),
    };
    protected override ZuiComponent.ParamDefinition[] Outputs => outputs;
    #endregion

    /// <summary>
    /// Each per-style output holds a subset of Lights. So while Lights is present it is the only
    /// output that previews, which avoids drawing the same lights twice. If Lights has been
    /// removed, every remaining output previews.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      var i = Params.IndexOfOutputParam("Lights");
      if (i < 0)
        foreach (var output in Params.Output.Cast<IGH_PreviewObject>())
          output.Hidden = false;
      else
      {
        foreach (var output in Params.Output.Cast<IGH_PreviewObject>())
          output.Hidden = true;
        (Params.Output[i] as IGH_PreviewObject).Hidden = false;
      }
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var document = CurrentDocument;
      if (document is null) return;
      // With every output removed there is nothing to fill, so the document is not queried.
      if (Params.Output.Count is 0) return;

      int i = 0;
      // A false return stops the solve. A filter left unset comes back null, and for the layer
      // filter that means no layer filtering.
      if (!TryGetData(DA, inputs[i++].Param.Name, out string nameFilter)) return;
      if (!TryGetData(DA, inputs[i++].Param.Name, out string layerFilter)) return;

      var nameParam = Params.Input[0] as Param_MatchText;
      var layerParam = Params.Input[1] as Param_MatchText;
      // A null set stands for "any layer". Otherwise it holds the indices of the non-deleted
      // layers that pass the layer filter.
      var layers = layerFilter is null ? null :
        new HashSet<int>(from x in document.Layers
                         where !x.IsDeleted && PassFilter(x, layerFilter, layerParam)
                         select x.Index);
      // A layer filter that matches no layer can't let any light through, so the outputs are left
      // unset.
      if (layers?.Count is 0) return;

      using (var e = Grasshopper.Rhinoceros.ModelManifest.EnableSynchronisedContent(ExpireOnModelEvent))
      {
        // The query is deferred, so the light table is filtered again each time an output's lambda
        // enumerates it.
        var lights = document.Lights.Where(x => !x.IsDeleted && PassFilter(x, nameFilter, nameParam))
                                    .Where(x => layers?.Contains(x.Attributes.LayerIndex) ?? true)
                                    .TakeWhileIsNotEscapeKeyDown(this, 2);
        for (int j = 0; j < outputs.Length; j++)
        {
          // For example, the Dl output carries WorldDirectional and gets only lights whose
          // LightGeometry.LightStyle is WorldDirectional. The Lights output carries None and gets
          // every filtered light.
          var lightType = outputs[j].Tag is LightStyle _ ? (LightStyle)outputs[j].Tag : LightStyle.None;
          TrySetDataList(DA, outputs[j].Param.Name, () => from x in lights
                                                          where lightType == LightStyle.None || x.LightGeometry.LightStyle == lightType
                                                          select (ModelObject)x);
        }
      }
    }

    /// <summary>
    /// Every subscription added here has a matching removal in RemoveModelHandlers, so the two
    /// lists must be changed together.
    /// </summary>
    protected override void AddModelHandlers()
    {
      base.AddModelHandlers();

      RhinoDoc.AddRhinoObject += OnObjectAdded;
      RhinoDoc.DeleteRhinoObject += OnObjectDeleted;
      RhinoDoc.UndeleteRhinoObject += OnObjectUndeleted;
      RhinoDoc.ReplaceRhinoObject += OnObjectReplaced;
      RhinoDoc.ModifyObjectAttributes += OnObjectAttributesModified;
      RhinoDoc.LayerTableEvent += OnLayerTableEvent;
      RhinoDoc.LightTableEvent += OnLightTableEvent;
    }

    protected override void RemoveModelHandlers()
    {
      base.RemoveModelHandlers();

      RhinoDoc.AddRhinoObject -= OnObjectAdded;
      RhinoDoc.DeleteRhinoObject -= OnObjectDeleted;
      RhinoDoc.UndeleteRhinoObject -= OnObjectUndeleted;
      RhinoDoc.ReplaceRhinoObject -= OnObjectReplaced;
      RhinoDoc.ModifyObjectAttributes -= OnObjectAttributesModified;
      RhinoDoc.LayerTableEvent -= OnLayerTableEvent;
      RhinoDoc.LightTableEvent -= OnLightTableEvent;
    }

    /// <summary>
    /// Holds the ids of objects seen in a replace event, so that a later add, delete or undelete
    /// with the same id is not handled a second time.
    /// </summary>
    readonly HashSet<Guid> ObjectsInFlux = new HashSet<Guid>();

    /// <summary>
    /// The id is recorded before the dispatch. The single call passes both the new and the old
    /// object, so one evaluation covers both sides of the replace.
    /// </summary>
    void OnObjectReplaced(object sender, RhinoReplaceObjectEventArgs e)
    {
      ObjectsInFlux.Add(e.ObjectId);
      ObjectTableEvent(sender, e.NewRhinoObject, e.NewRhinoObject.Attributes, e.OldRhinoObject, e.OldRhinoObject.Attributes);
    }

    void OnObjectAdded(object sender, RhinoObjectEventArgs e)
    {
      // Remove returns true only for an id recorded by a replace. It clears that entry and skips
      // the event, since the replace was already handled.
      if (ObjectsInFlux.Remove(e.ObjectId)) return;
      ObjectTableEvent(sender, e.TheObject, e.TheObject.Attributes, null, null);
    }

    void OnObjectDeleted(object sender, RhinoObjectEventArgs e)
    {
      // This uses Contains rather than Remove, so the id stays recorded for a following add or
      // undelete of the same id to consume.
      if (ObjectsInFlux.Contains(e.ObjectId)) return;
      ObjectTableEvent(sender, null, null, e.TheObject, e.TheObject.Attributes);
    }

    void OnObjectUndeleted(object sender, RhinoObjectEventArgs e)
    {
      if (ObjectsInFlux.Remove(e.ObjectId)) return;
      ObjectTableEvent(sender, e.TheObject, e.TheObject.Attributes, null, null);
    }

    void OnObjectAttributesModified(object sender, RhinoModifyObjectAttributesEventArgs e)
    {
      // The same object fills both roles, but with its old attributes on the old side, so a light
      // moved between layers is tested against both layers.
      ObjectTableEvent(sender, e.RhinoObject, e.RhinoObject.Attributes, e.RhinoObject, e.OldAttributes);
    }

    void OnLightTableEvent(object sender, LightTableEventArgs e)
    {
      // Only the new state is passed, so name and layer filters are tested against the light as it
      // is now.
      ObjectTableEvent(sender, e.NewState, e.NewState.Attributes, null, null);
    }

    /// <summary>
    /// Decides whether an object change could alter the outputs. Either object may be null, as in
    /// the add and delete handlers, but not both.
    /// </summary>
    void ObjectTableEvent(object sender, RhinoObject newObj, ObjectAttributes newAttr, RhinoObject oldObj, ObjectAttributes oldAttr)
    {
      // No solution has run yet, so there is nothing to expire.
      if (Phase == GH_SolutionPhase.Blank) return;
      var document = newObj?.Document ?? oldObj?.Document;
      if (!IsRelevantDocument(document)) return;

      // Type collects only the Light bit of either object, so changes to non-light objects return
      // below. Reference objects and instance-definition geometry on either side are ignored.
      var type = ObjectType.None;
      if (newObj != null)
      {
        if (newObj.IsReference) return;
        if (newObj.IsInstanceDefinitionGeometry) return;
        type |= newObj.ObjectType & ObjectType.Light;
      }
      if (oldObj != null)
      {
        if (oldObj.IsReference) return;
        if (oldObj.IsInstanceDefinitionGeometry) return;
        type |= oldObj.ObjectType & ObjectType.Light;
      }
      if (type == ObjectType.None) return;

      var nameParam = Params.Input[0] as Param_MatchText;
      var nameTree = nameParam.VolatileData;
      var layerParam = Params.Input[1] as Param_MatchText;
      var layerTree = layerParam.VolatileData;
      // With no name or layer filter data, any light change expires the solution. Otherwise it
      // expires only when some name filter matches the new object or the old attributes, or some
      // layer filter matches the layer of the new or old attributes.
      if (!nameTree.IsEmpty || !layerTree.IsEmpty)
      {
        foreach (var nameFilter in nameTree.AllData(true).Cast<GH_String>())
        {
          if (PassFilter(newObj, nameFilter.Value, nameParam) ||
              PassFilter(oldAttr, nameFilter.Value, nameParam))
          { DocumentModified(document); return; }
        }

        foreach (var layerFilter in layerTree.AllData(true).Cast<GH_String>())
        {
          // The null checks matter here: an add has no old attributes and a delete has no new
          // ones.
          if ((newAttr != null && PassFilter(document.Layers[newAttr.LayerIndex], layerFilter.Value, layerParam)) ||
              (oldAttr != null && PassFilter(document.Layers[oldAttr.LayerIndex], layerFilter.Value, layerParam)))
          { DocumentModified(document); return; }
        }
      }
      else DocumentModified(document);
    }

    /// <summary>
    /// Expires the solution for layer changes that the layer filter data could match.
    /// </summary>
    void OnLayerTableEvent(object sender, LayerTableEventArgs e)
    {
      if (Phase == GH_SolutionPhase.Blank) return;
      // Event types ordered after Modified in LayerTableEventType are ignored.
      if (e.EventType > LayerTableEventType.Modified) return;
      if (!IsRelevantDocument(e.Document)) return;

      var layerParam = Params.Input[1] as Param_MatchText;
      var layerTree = layerParam.VolatileData;
      // Without layer filter data, any handled layer change expires the solution. Otherwise it
      // expires when the filter matches the layer's new or old state.
      if (!layerTree.IsEmpty)
      {
        foreach (var layerFilter in layerTree.AllData(true).Cast<GH_String>())
        {
          if (PassFilter(e.NewState, layerFilter.Value, layerParam) ||
              PassFilter(e.OldState, layerFilter.Value, layerParam))
          { DocumentModified(e.Document); return; }
        }
      }
      else DocumentModified(e.Document);
    }
  }
}
