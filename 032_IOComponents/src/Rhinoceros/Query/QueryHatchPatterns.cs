/*
 * Lists the hatch patterns of the current Rhino document, filtered by name and optionally by
 * scaling style, and recomputes when the hatch pattern table changes. SolveInstance reads both
 * filters and keeps the non-deleted patterns that PassFilter accepts. If a scaling style was
 * given, it then keeps only the patterns whose ScalingStyle equals it.
 * VariableParameterMaintenance gives the Scaling Style input its named values. The table event
 * handler calls DocumentModified only when a change could alter the list.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using System.Drawing;
using System.Windows.Forms;
using Rhino;
using Rhino.Geometry;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;

namespace IOComponents.Rhinoceros.Query
{
  public sealed class QueryHatchPatterns : QueryContent
  {
    #region Construction
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition
      (
        new Param_MatchText
        {
          Name = "Name", NickName = "N", Description =
          $"Name filter. Right-click on this parameter to set the matching method.",
          Optional = true
        }),
      new ParamDefinition
      (
        new Param_Integer
        {
          Name = "Scaling Style", NickName = "Ss", Description =
          $"Scaling Style Filter: \r\n" +
          $"{(int)DisplayScalingStyle.Drafting:D}) Drafting (Segments are scaled acording to the viewport scale)\r\n" +
          $"{(int)DisplayScalingStyle.Model:D}) Model (No scaling is applied to the segments)",
          Optional = true
        }, ParamRelevance.Primary)
    };

    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition
      (
        new Param_ModelHatchPattern
        {
          Name = "Hatch Patterns", NickName = "P", Description = $"The resultant list of available hatch patterns in the model.",
          ExpireOnChange = null, Access = GH_ParamAccess.list
        })
    };

    public override Guid ComponentGuid => new Guid("{FF5D442A-44F2-4631-9295-DBB43EFECB7A}");
    public override GH_Exposure Exposure => GH_Exposure.tertiary;
    protected override Bitmap Icon => BitmapExtension.LoadSVG("QueryHatches");
    public QueryHatchPatterns() : base
    (
      "Query Model Hatch Patterns", "Hatches", "Query a Rhino document for all available hatch patterns",
      ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory
    ) { }
    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      // The input is looked up by name and may be absent from the component, hence the index and
      // type checks before it is touched.
      int paramIndex = Params.IndexOfInputParam("Scaling Style");
      if (paramIndex >= 0 && Params.Input[paramIndex] is Param_Integer param)
      {
        // Clearing first keeps repeated maintenance calls from adding the same named values twice.
        param.ClearNamedValues();
        param.AddNamedValue("Drafting", 0);
        param.AddNamedValue("Model", 1);
      }
    }
    #endregion

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      void dataFallback(RhinoDoc doc)
      {
        int index = 0;
        // The index steps through the inputs array in order: first the name filter, then Scaling
        // Style.
        if (!TryGetData(DA, inputs[index++].Param.Name, out string name))
          return;
        // The result is not checked: when no scaling style is given, scalingScale has no value and
        // the second filter below is skipped.
        TryGetData(DA, inputs[index++].Param.Name, out DisplayScalingStyle? scalingScale);

        var param = Params.Input[0] as Param_MatchText;
        using (ModelManifest.SynchronizedScope(ExpireOnModelEvent))
        {
          var values = doc.HatchPatterns.Where(x => !x.IsDeleted && PassFilter(x, name, param)).Select(x => (ModelHatchPattern)x);

          if (scalingScale.HasValue)
            values = values.Where(x => x.ScalingStyle == scalingScale);

          // Both Where clauses are deferred and only run when SetDataList enumerates the sequence
          // inside the synchronized scope.
          DA.SetDataList(0, values.TakeWhileIsNotEscapeKeyDown(this));
        }
      }

      if (CurrentDocument is RhinoDoc doc)
        dataFallback(doc);
    }

    protected override void AddModelHandlers()
    {
      base.AddModelHandlers();
      // This static event keeps a reference to the component until RemoveModelHandlers detaches
      // it.
      RhinoDoc.HatchPatternTableEvent += HatchPatternTableEvent;
    }

    protected override void RemoveModelHandlers()
    {
      RhinoDoc.HatchPatternTableEvent -= HatchPatternTableEvent;
      base.RemoveModelHandlers();
    }

    private void HatchPatternTableEvent(object sender, HatchPatternTableEventArgs e)
    {
      // Table events are ignored while the component is in the Blank phase.
      if (Phase == GH_SolutionPhase.Blank) return;

      switch (e.EventType)
      {
        case HatchPatternTableEventType.Added:
        case HatchPatternTableEventType.Deleted:
        case HatchPatternTableEventType.Modified:
        case HatchPatternTableEventType.Undeleted:
          break;
        default:
          return;
      }

      // A null state counts as not a reference here; a pattern flagged as reference on either side
      // never triggers recomputation.
      if (!IsRelevantDocument(e.Document, false) || e.NewState?.IsReference == true || e.OldState?.IsReference == true)
        return;

      var param = Params.Input[0] as Param_MatchText;
      var data_volatile = param.VolatileData;
      // Only the name filter decides here. A change to a pattern whose name passes still expires
      // the component, even if its scaling style keeps it out of the output.
      if (!data_volatile.IsEmpty)
      {
        foreach (Grasshopper.Kernel.Types.GH_String elementVolatile in data_volatile.AllData(true))
        {
          // OldState is null-checked before the second PassFilter, so an event without an old
          // state is judged on NewState alone. Checking both states catches renames into and out
          // of the filter.
          if (PassFilter(e.NewState, elementVolatile.Value, param)
            || (e.OldState != null && PassFilter(e.OldState, elementVolatile.Value, param)))
          {
            DocumentModified(e.Document);
            return;
          }
        }
      }
      else
      {
        // With no filter values, every event that reaches this point expires the component.
        DocumentModified(e.Document);
      }
    }

    protected override void AppendAdditionalComponentMenuItems(ToolStripDropDown menu)
    {
      base.AppendAdditionalComponentMenuItems(menu);
      // The output type's document menu items follow the base component items.
      Param_ModelHatchPattern.AppendDocumentMenuItems(menu);
    }
  }
}
