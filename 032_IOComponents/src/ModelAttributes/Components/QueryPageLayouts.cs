/*
 * Grasshopper component that returns the page-layout views of the active Rhino document whose
 * names match a wildcard filter. SolveInstance reads the filter by input name, maps every view to
 * its main viewport, keeps page main viewports only and wraps each match by Id. AddModelHandlers
 * and RemoveModelHandlers subscribe to and release the view events as a pair. When a page view is
 * created, destroyed or modified and passes one of the current filter strings, DocumentModified is
 * called for its document. A rename of a page view always triggers it.
 */
using System;
using System.Drawing;
using System.Linq;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;

using Rhino;
using Rhino.Display;

namespace IOComponents.ModelAttributes.Components
{
  public class QueryPageLayouts : QueryModelComponent
  {
    /// <summary>
    /// The single Name input defaults to "*"; SolveInstance looks it up by this definition's name,
    /// not by position.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = ("An optional view name filter. A wildcard (*) input will return all available views."),
        Optional = true
      }.SetDefaultValue("*"), ParamRelevance.Binding)
    };

    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_PageLayout
      {
        Name = "Pages",
        NickName = "P",
        Description = ("The resultant list of available page layouts"),
        Access = GH_ParamAccess.list
      }, ParamRelevance.Binding)
    };

    public override Guid ComponentGuid => new Guid("{DD56E383-3492-4DA2-B857-781FAF3F6A39}");

    public override GH_Exposure Exposure => GH_Exposure.primary;

    protected override Bitmap Icon => UIUtility.LoadSVG("QueryPages");

    public QueryPageLayouts() : base(
       name: ("Query Pages"),
       nickname: ("Pages"),
       description: ("Query a Rhino document for all available page layouts"),
       category: ModuleOptions.ComponentsCategory,
       subCategory: ModuleOptions.ViewportsSubcategory
    )
    { }

    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Without an active Rhino document the method returns before any output is set.
      if (!(Instances.ActiveRhinoDoc is RhinoDoc doc))
        return;

      int paramIndex = 0;
      // paramIndex walks the inputs array so further inputs can be read in definition order; a
      // failed read ends the solve early.
      if (!TryGetData(DA, inputs[paramIndex++].Param.Name, out string filter))
        return;

      var viewports = doc.Views.Select(x => x.MainViewport).TakeWhileIsNotEscapeKeyDown(this);

      // Only PageViewMainViewport viewports are kept, so detail viewports inside a page are not
      // listed. A null filter yields an empty list, and the query runs only when TrySetDataList
      // invokes the lambda.
      TrySetDataList(DA, "Pages", () => from viewport in viewports.Where(x => x.ViewportType == ViewportType.PageViewMainViewport).Where(x => filter != null && Utility.LikeOperator(x.Name, filter))
                                        select new GH_PageLayout(viewport.Id));
    }

    protected override void AddModelHandlers()
    {
      base.AddModelHandlers();

      // Create, destroy and modify share one handler that checks the filter; rename needs its own
      // handler because matching against the new name alone is not enough.
      RhinoView.Create += ViewTableEvent;
      RhinoView.Destroy += ViewTableEvent;
      RhinoView.Modified += ViewTableEvent;
      RhinoView.Rename += ViewRenameEvent;
    }

    private void ViewTableEvent(object sender, ViewEventArgs e)
    {
      // Model views are ignored here; they are handled by QueryModelViewports.
      if (e.View.MainViewport.ViewportType != ViewportType.PageViewMainViewport)
        return;

      // AllData(true) skips null entries, and each remaining filter string is tested separately
      // against the view.
      foreach (var filter in Params.Input[0].VolatileData.AllData(true).OfType<GH_String>())
      {
        if (PassFilter(e.View, filter.Value))
          DocumentModified(e.View.Document);
      }
    }

    private void ViewRenameEvent(object sender, ViewEventArgs e)
    {
      // The previous name is not known here, so any rename of a page view expires it.
      if (e.View.MainViewport.ViewportType == ViewportType.PageViewMainViewport)
        DocumentModified(e.View.Document);
    }

    protected override void RemoveModelHandlers()
    {
      // Handlers are removed in the reverse order of AddModelHandlers, and the base call comes
      // last, mirroring the add side where it comes first.
      RhinoView.Rename -= ViewRenameEvent;
      RhinoView.Modified -= ViewTableEvent;
      RhinoView.Destroy -= ViewTableEvent;
      RhinoView.Create -= ViewTableEvent;

      base.RemoveModelHandlers();
    }
  }
}
