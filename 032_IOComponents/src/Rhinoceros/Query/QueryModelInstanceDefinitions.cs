/*
 * Lists the block definitions of the active Rhino document whose names match the optional Name
 * pattern and outputs them as model instance definition goo. With automatic updates on, it listens
 * to block definition table changes and to attribute changes of geometry inside definitions. It
 * calls DocumentModified only when a change could alter its result.
 */
namespace IOComponents.Rhinoceros.Query
{
  using Grasshopper;
  using Grasshopper.Kernel;
  using Grasshopper.Rhinoceros.Model;
  using Rhino;
  using Rhino.DocObjects;
  using Rhino.DocObjects.Tables;
  using System;
  using System.Linq;
  public class QueryModelInstanceDefinitions : QueryModelComponent
  {
    /// <summary>
    /// Definitions of the single input and single output, shared by all instances and built once in
    /// the static constructor.
    /// </summary>
    private static readonly ParamDefinition[] inputs, outputs;
    public override System.Guid ComponentGuid => new System.Guid("{960a32ab-3e64-4075-855d-df701ee924e7}");
    public override GH_Exposure Exposure => GH_Exposure.tertiary;
    protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("QueryBlockDefinitions");
    public QueryModelInstanceDefinitions() : base("Query Model Block Definitions", "Block Definition", "Query a Rhino document for all available block definitions", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
    { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Reads the active Rhino document, not the owning Grasshopper document, and outputs nothing
      // when none is open.
      if (Instances.ActiveRhinoDoc is not RhinoDoc document) return;

      var j = 0;
      if (!TryGetData<string>(DA, inputs[j++].Param.Name, out var name)) return;

      //Pattern Params
      var param = Params.Input[0] as Grasshopper.Rhinoceros.Model.Params.Param_MatchText;

      // Deleted definitions are skipped, and each match is wrapped by document and id.
      DA.SetDataList(0, document.InstanceDefinitions.Where(x => !x.IsDeleted && PassFilter(x, name, param)).TakeWhileIsNotEscapeKeyDown(this).Select(x => new GH_ModelInstanceDefinition(document, x.Id)));
    }

    protected override void AddModelHandlers()
    {
      // Base handlers are attached first; RemoveModelHandlers detaches them in reverse order.
      base.AddModelHandlers();
      RhinoDoc.InstanceDefinitionTableEvent += InstanceDefinitionTableEvent;
      RhinoDoc.ModifyObjectAttributes += OnObjectAttributesModified;
    }
    protected override void RemoveModelHandlers()
    {
      RhinoDoc.ModifyObjectAttributes -= OnObjectAttributesModified;
      RhinoDoc.InstanceDefinitionTableEvent -= InstanceDefinitionTableEvent;
      base.RemoveModelHandlers();
    }

    private void OnObjectAttributesModified(object sender, RhinoModifyObjectAttributesEventArgs e)
    {
      // Only geometry belonging to a block definition matters, and only when it appears in a
      // definition already on the output. One matching definition is enough to trigger a single
      // DocumentModified call.
      if (!e.RhinoObject.IsInstanceDefinitionGeometry) return;
      if (!IsRelevantDocument(e.Document)) return;
      foreach (var definition in Params.Output[0].VolatileData.AllData(true).OfType<GH_ModelInstanceDefinition>())
        if (definition?.Objects?.Select(x => x.Id).Any(x => x == e.RhinoObject.Id) == true)
        {
          DocumentModified(e.Document);
          break;
        }
    }
    private void InstanceDefinitionTableEvent(object sender, InstanceDefinitionTableEventArgs e)
    {
      // Event types ordered after Modified in the enum are ignored.
      if (e.EventType > InstanceDefinitionTableEventType.Modified) return;
      if (!IsRelevantDocument(e.Document)) return;
      //Pattern Params
      var param = Params.Input[0] as Grasshopper.Rhinoceros.Model.Params.Param_MatchText;

      var data = param.VolatileData;
      // When name patterns are present, the change counts only if the definition before or after
      // it matches one of them, so renaming into or out of the filter still triggers. With no
      // patterns, every change counts.
      if (!data.IsEmpty)
      {
        foreach (Grasshopper.Kernel.Types.GH_String goo in data.AllData(true))
          if (PassFilter(e.NewState, goo.Value, param) || PassFilter(e.OldState, goo.Value, param))
          { DocumentModified(e.Document); break; }
      }
      else
        DocumentModified(e.Document);
    }

    /// <summary>
    /// The name input is optional and defaults to "*"; the output is a list.
    /// </summary>
    static QueryModelInstanceDefinitions()
    {
      inputs = new ParamDefinition[]
      {
        new ParamDefinition(new Grasshopper.Rhinoceros.Model.Params.Param_MatchText()
        {
          Name = "Name",
          NickName = "N",
          Description = "An optional name filter. Right-click on this parameter to set the matching method.",
          Optional = true,
        }.SetDefaultValue("*"), ParamRelevance.Binding),
      };
      outputs = new ParamDefinition[]
      {
        new ParamDefinition(new Grasshopper.Rhinoceros.Model.Params.Param_ModelInstanceDefinition()
        {
          Name = "Block Definitions",
          NickName = "Bd",
          Description = "The resultant list of available block definitions in the model.",
          Access = Grasshopper.Kernel.GH_ParamAccess.list
        }, ParamRelevance.Binding)
      };
    }
  }
}
