/*
 * Lists the section styles of the current Rhino document, optionally filtered by name, and
 * recomputes when the section style table changes. SolveInstance reads the name filter and walks
 * doc.SectionStyles, outputting each non-deleted style that PassFilter accepts under the input's
 * matching method. AddModelHandlers and RemoveModelHandlers attach and detach the static
 * SectionStyleTableEvent. Its handler calls DocumentModified only for changes that could alter the
 * result.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using System.Drawing;
using System.Windows.Forms;
using Rhino;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;

namespace IOComponents.Rhinoceros.Query
{
  public sealed class QuerySectionStyles : QueryContent
  {
    #region Construction
    /// <summary>
    /// The one optional input; SolveInstance and the event handler both read it as Params.Input[0]
    /// cast to Param_MatchText.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition
      (
        new Param_MatchText
        {
          Name = "Name", NickName = "N", Description =
          $"Name filter. Right-click on this parameter to set the matching method.",
          Optional = true
        })
    };

    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition
      (
        new Param_ModelSectionStyle
        {
          Name = "Section Styles", NickName = "Ss", Description = $"The resultant list of available section styles in the model.",
          ExpireOnChange = null, Access = GH_ParamAccess.list
        },
        ParamRelevance.Primary)
    };

    public override Guid ComponentGuid => new Guid("{b93aaccd-8c65-46d1-bfbc-6c422addded6}");
    public override GH_Exposure Exposure => GH_Exposure.senary | GH_Exposure.obscure;
    protected override Bitmap Icon => Properties.Resources.QuerySectionStyles_24x24;
    public QuerySectionStyles() : base
    (
      "Query Model Section Styles", "Section Styles", "Query a Rhino document for all available section styles",
      ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory
    ) { }
    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;
    #endregion

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      void dataFallback(RhinoDoc doc)
      {
        int index = 0;
        // If no name can be read, the method returns before SetDataList and the output stays
        // empty.
        if (!TryGetData(DA, inputs[index++].Param.Name, out string name))
          return;

        var param = Params.Input[0] as Param_MatchText;

        using (ModelManifest.SynchronizedScope(ExpireOnModelEvent))
        {
          // The query is deferred and only runs as SetDataList consumes it, still inside the
          // synchronized scope.
          var values = doc.SectionStyles.Where(x => !x.IsDeleted && PassFilter(x, name, param)).Select(x => (ModelSectionStyle)x);

          DA.SetDataList(0, values.TakeWhileIsNotEscapeKeyDown(this));
        }
      }

      // If the current document is not a RhinoDoc, nothing is output.
      if (CurrentDocument is RhinoDoc doc)
        dataFallback(doc);
    }

    protected override void AddModelHandlers()
    {
      base.AddModelHandlers();
      // RemoveModelHandlers must detach this again, or the static event keeps calling into the
      // component.
      RhinoDoc.SectionStyleTableEvent += SectionStyleTableEvent;
    }

    protected override void RemoveModelHandlers()
    {
      RhinoDoc.SectionStyleTableEvent -= SectionStyleTableEvent;
      base.RemoveModelHandlers();
    }

    private void SectionStyleTableEvent(object sender, SectionStyleTableEventArgs e)
    {
      // Table events are ignored while the component is in the Blank phase.
      if (Phase == GH_SolutionPhase.Blank) return;

      switch (e.EventType)
      {
        case SectionStyleTableEventType.Added:
        case SectionStyleTableEventType.Deleted:
        case SectionStyleTableEventType.Modified:
        case SectionStyleTableEventType.Undeleted:
          break;
        default:
          return;
      }

      // A missing state counts as not a reference; a reference style on either side is ignored.
      if (!IsRelevantDocument(e.Document, false) || e.NewState?.IsReference == true || e.OldState?.IsReference == true)
        return;

      var param = Params.Input[0] as Param_MatchText;
      var data_volatile = param.VolatileData;
      // Each filter value is tried against both the new and the old state, so a style renamed into
      // or out of the filter expires the component. The first match is enough, and the loop
      // returns at once.
      if (!data_volatile.IsEmpty)
      {
        foreach (Grasshopper.Kernel.Types.GH_String elementVolatile in data_volatile.AllData(true))
        {
          if (PassFilter(e.NewState, elementVolatile.Value, param) || PassFilter(e.OldState, elementVolatile.Value, param))
          {
            DocumentModified(e.Document);
            return;
          }
        }
      }
      else
      {
        // With no filter values, any change that gets this far expires the component.
        DocumentModified(e.Document);
      }
    }

    protected override void AppendAdditionalComponentMenuItems(ToolStripDropDown menu)
    {
      base.AppendAdditionalComponentMenuItems(menu);
      // The output type's document menu items follow the base component items.
      Param_ModelSectionStyle.AppendDocumentMenuItems(menu);
    }
  }
}
