/*
 * Outputs the current document's sun and skylight as model content, with no inputs. SolveInstance
 * reads both inside a synchronised-content scope. The sun, skylight and render content handlers
 * expire the solution through DocumentModified only for a relevant document, and render content
 * changes count only when they touch the skylighting environment.
 */
using System;
using Rhino;
using Rhino.Render;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Params;
using ZuiComponent = IOComponents.ZuiComponent;
using Grasshopper.Rhinoceros.Model.Params;

namespace IOComponents.Rhinoceros.Query
{
  public class QueryRenderOptions : QueryContent
  {
    public override Guid ComponentGuid => new Guid("{9067A37E-1B6B-4F94-BCD0-B2843BB936F9}");
    public override GH_Exposure Exposure => GH_Exposure.octonary | GH_Exposure.obscure;
    protected override System.Drawing.Bitmap Icon => Properties.Resources.QueryRenderOptions_24x24;

    public QueryRenderOptions() : base("Query Render Options", "Render", "Query a Rhino document for its render options", ModuleOptions.ComponentsCategory, ModuleOptions.RenderSubcategory) { }

    #region inputs/outputs
    /// <summary>
    /// There are no inputs, so the result depends only on the current document.
    /// </summary>
    private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[0];
    protected override ZuiComponent.ParamDefinition[] Inputs => inputs;

    private static readonly ZuiComponent.ParamDefinition[] outputs = new[]
    {
      new ZuiComponent.ParamDefinition(new Param_ModelContent { Name = "Sun", NickName = "S", Description = "The Rhino sun light", Access = GH_ParamAccess.item }),
      new ZuiComponent.ParamDefinition(new Param_ModelContent { Name = "Skylight", NickName = "Sk", Description = "The Rhino skylight", Access = GH_ParamAccess.item })
    };
    protected override ZuiComponent.ParamDefinition[] Outputs => outputs;
    #endregion

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var document = CurrentDocument;
      if (document is null) return;

      using (var e = Grasshopper.Rhinoceros.ModelManifest.EnableSynchronisedContent(ExpireOnModelEvent))
      {
        // The indices 0 and 1 follow the order of the outputs array, Sun then Skylight.
        DA.SetData(0, ModelRenderSun.Attributes.From(document));
        DA.SetData(1, ModelRenderSkylight.Attributes.From(document));
      }
    }

    /// <summary>
    /// Each subscription here is undone in RemoveModelHandlers, so both lists must change together.
    /// </summary>
    protected override void AddModelHandlers()
    {
      base.AddModelHandlers();

      Sun.Changed += OnSunChanged;
      Skylight.Changed += OnSkylightChanged;
      RenderContent.ContentChanged += OnRenderEnvironmentChanged;
    }

    protected override void RemoveModelHandlers()
    {
      base.RemoveModelHandlers();

      Sun.Changed -= OnSunChanged;
      Skylight.Changed -= OnSkylightChanged;
      RenderContent.ContentChanged -= OnRenderEnvironmentChanged;
    }

    /// <summary>
    /// The output is a single item with no filter, so any sun change in a relevant document expires
    /// the solution.
    /// </summary>
    void OnSunChanged(object sender, RenderPropertyChangedEvent e)
    {
      if (!IsRelevantDocument(e.Document)) return;
      DocumentModified(e.Document);
    }

    void OnSkylightChanged(object sender, RenderPropertyChangedEvent e)
    {
      if (!IsRelevantDocument(e.Document)) return;
      DocumentModified(e.Document);
    }

    /// <summary>
    /// The skylighting environment is looked up again on each event rather than cached, so a newly
    /// assigned environment is used straight away.
    /// </summary>
    void OnRenderEnvironmentChanged(object sender, RenderContentChangedEventArgs e)
    {
      if (!IsRelevantDocument(e.Document)) return;
      // Only changes to the environment used for skylighting while rendering, or to content
      // whose parent is that environment, affect the skylight output.
      var environment = e.Document.RenderSettings.RenderEnvironment(RenderSettings.EnvironmentUsage.Skylighting, RenderSettings.EnvironmentPurpose.ForRendering);
      if (environment is null) return;
      // When the changed content is null, or neither it nor its parent is the environment, the
      // solution is not expired.
      if (e.Content?.Id == environment.Id || e.Content?.Parent?.Id == environment.Id)
        DocumentModified(e.Document);
    }
  }
}
