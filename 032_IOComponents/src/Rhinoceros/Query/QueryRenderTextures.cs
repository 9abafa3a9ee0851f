/*
 * Lists the render textures of the current Rhino document, optionally narrowed by a name filter,
 * and asks for a re-solve when that list may have changed. SolveInstance reads the Name value,
 * keeps the textures PassFilter accepts and casts each to ModelRenderTexture for the single list
 * output. AddModelHandlers subscribes to four static RenderContent events and RemoveModelHandlers
 * detaches them; each handler passes a new state, an old state or both to RenderContentTableEvent.
 * That method calls DocumentModified only when the new state's top-level parent is absent or a
 * texture, and the Name input is empty or some filter value passes the new or old state.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Grasshopper;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;
using Rhino;
using Rhino.Render;
using static IOComponents.ZuiComponent;

namespace IOComponents.Rhinoceros.Query
{
  public class QueryRenderTextures : QueryContent
  {
    /// <summary>
    /// Static, so every instance shares the definitions built once in the static constructor.
    /// </summary>
    private static readonly ParamDefinition[] inputs;

    private static readonly ParamDefinition[] outputs;

    /// <summary>
    /// Grasshopper keys saved components by this value, so it must not change.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{91B5CFC2-A618-48E3-BDC5-1FBC356D4B68}");

    public override GH_Exposure Exposure => GH_Exposure.hidden;

    protected override Bitmap Icon => Resources.QueryTextures_24x24;

    public QueryRenderTextures()
      : base("Query Model Textures", "Textures", "Query a Rhino document for all available render textures", ModuleOptions.ComponentsCategory, ModuleOptions.RenderSubcategory)
    {
    }

    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // No Rhino document means no output.
      if (!(CurrentDocument is RhinoDoc rhinoDoc))
        return;
      int index = 0;
      // Reads definition 0, the Name filter, by its name; on failure the method returns before
      // SetDataList.
      if (!TryGetData(DA, inputs[index++].Param.Name, out string data))
        return;
      // The parameter goes to PassFilter together with the text.
      Param_MatchText param_MatchText = Params.Input[0] as Param_MatchText;
      // The filtered list is produced and set before this scope is disposed.
      using (ModelManifest.EnableSynchronisedContent(ExpireOnModelEvent))
      {
        // Where and Select run lazily, as output 0 enumerates the sequence.
        IEnumerable<ModelRenderTexture> renderTextures = rhinoDoc.RenderTextures.Where<RenderTexture>(x => PassFilter(x, data, param_MatchText)).Select<RenderTexture, ModelRenderTexture>(x => (ModelRenderTexture) x);
        DA.SetDataList(0, renderTextures.TakeWhileIsNotEscapeKeyDown(this, 2));
      }
    }

    protected override void AddModelHandlers()
    {
      // Base first on attach; RemoveModelHandlers reverses the order and calls the base last.
      base.AddModelHandlers();
      // These static events reference this component until they are removed.
      RenderContent.ContentAdded += new EventHandler<RenderContentEventArgs>(this.RenderContentAdded);
      RenderContent.ContentDeleting += new EventHandler<RenderContentEventArgs>(this.RenderContentDeleting);
      RenderContent.ContentReplaced += new EventHandler<RenderContentEventArgs>(this.RenderContentReplaced);
      RenderContent.ContentChanged += new EventHandler<RenderContentChangedEventArgs>(this.RenderContentChanged);
    }

    protected override void RemoveModelHandlers()
    {
      // An equal delegate (same target and method) is enough to unsubscribe.
      RenderContent.ContentChanged -= new EventHandler<RenderContentChangedEventArgs>(this.RenderContentChanged);
      RenderContent.ContentReplaced -= new EventHandler<RenderContentEventArgs>(this.RenderContentReplaced);
      RenderContent.ContentDeleting -= new EventHandler<RenderContentEventArgs>(this.RenderContentDeleting);
      RenderContent.ContentAdded -= new EventHandler<RenderContentEventArgs>(this.RenderContentAdded);
      base.RemoveModelHandlers();
    }

    private void RenderContentAdded(object sender, RenderContentEventArgs e)
    {
      // Only a new state exists for added content.
      this.RenderContentTableEvent(e.Document, e.Content, (RenderContent) null);
    }

    private void RenderContentDeleting(object sender, RenderContentEventArgs e)
    {
      // The deleted texture becomes the old state; the new state stays null.
      this.RenderContentTableEvent(e.Document, (RenderContent) null, e.Content);
    }

    private void RenderContentReplaced(object sender, RenderContentEventArgs e)
    {
      // Replacement is handled like an addition.
      this.RenderContentTableEvent(e.Document, e.Content, (RenderContent) null);
    }

    private void RenderContentChanged(object sender, RenderContentChangedEventArgs e)
    {
      // The old state lets a texture that no longer passes the filter still cause a re-solve.
      this.RenderContentTableEvent(e.Document, e.Content, e.OldContent);
    }

    private void RenderContentTableEvent(RhinoDoc document, RenderContent newState, RenderContent oldState)
    {
      if (Phase == GH_SolutionPhase.Blank)
        return;
      if (!IsRelevantDocument(document))
        return;
      // Reference content in either state is skipped.
      if (newState?.IsReference() == true || oldState?.IsReference() == true)
        return;
      // Both states become their top-level parent, so a texture nested inside other content is
      // judged by that owner, which then fails the type check.
      oldState = oldState?.TopLevelParent;
      newState = newState?.TopLevelParent;
      // A null new state gets through; the old state is filtered only by the as cast below.
      if (newState != null && !(newState is RenderTexture))
        return;
      Param_MatchText input = Params.Input[0] as Param_MatchText;
      IGH_Structure volatileData = input.VolatileData;
      // No filter value: any event reaching this point marks the document modified.
      if (!volatileData.IsEmpty)
      {
        // Example: with values X and Y, if the new state passes X, DocumentModified is called once
        // and Y is skipped.
        foreach (GH_String allDatum in volatileData.AllData(true))
        {
          if (PassFilter(newState, allDatum.Value, input) || PassFilter(oldState as RenderTexture, allDatum.Value, input))
          {
            DocumentModified(document);
            break;
          }
        }
      }
      else
        DocumentModified(document);
    }

    /// <summary>
    /// Runs once per type; input 0 is Name and output 0 is Textures, indices the rest of the class
    /// uses directly.
    /// </summary>
    static QueryRenderTextures()
    {
      Param_MatchText paramMatchText = new Param_MatchText();
      paramMatchText.Name = "Name";
      paramMatchText.NickName = "N";
      paramMatchText.Description = "Name filter. Right-click on this parameter to set the matching method.";
      // With no data here, every qualifying event counts as relevant.
      paramMatchText.Optional = true;
      QueryRenderTextures.inputs = new ParamDefinition[] { new ParamDefinition(paramMatchText) };
      Param_ModelRenderTexture paramModelRenderTexture = new Param_ModelRenderTexture();
      paramModelRenderTexture.Name = "Textures";
      paramModelRenderTexture.NickName = "T";
      paramModelRenderTexture.Description = "The resultant list of available textures in the model.";
      // List access puts the whole filtered sequence in the single output.
      paramModelRenderTexture.Access = GH_ParamAccess.list;
      QueryRenderTextures.outputs = new ParamDefinition[] { new ParamDefinition(paramModelRenderTexture) };
    }
  }
}
