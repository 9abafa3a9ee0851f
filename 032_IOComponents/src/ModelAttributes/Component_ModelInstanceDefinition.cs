/*
 * Builds or edits a Rhino model block definition from optional inputs and exposes its objects,
 * name, notes, URL and URL description as outputs. SolveInstance reads the inputs by position.
 * When more than one input is shown, it starts from the attributes of any incoming definition,
 * overrides each field whose input gave a non-null value, and rebuilds the definition from those
 * attributes. Otherwise the incoming definition passes through unchanged. Each output is then
 * taken from the resulting definition in the order of the outputs array, and the definition output
 * itself is nulled when neither a definition nor a name was supplied.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino;
using Rhino.DocObjects;

namespace IOComponents.ModelAttributes
{
  public class Component_ModelInstanceDefinition : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.tertiary;
    public override Guid ComponentGuid => new Guid("{eacece94-a2fa-4c51-9461-2baa582bc403}");
    protected override Bitmap Icon => UIUtility.LoadSVG("InstanceDefinition");

    /// <summary>
    /// SolveInstance reads these by index: 0 definition, 1 objects, 2 name, 3 notes, 4 URL, 5 URL
    /// description. Keep this order aligned with those reads.
    /// </summary>
    private static readonly ParamDefinition[ ] inputs = new ParamDefinition[ ]
    {
      new ParamDefinition(new Param_ModelInstanceDefinition
      {
        Name = "Block Definition",
        NickName = "Bd",
        Description = "Block Definition",
        Optional = true
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_ModelObject
      {
        Name = "Objects",
        NickName = "O",
        Description = "Geometric objects used to define the block.",
        Optional = true,
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "The name of the block definition.",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_String
      {
        Name = "Notes",
        NickName = "Nt",
        Description = "The description of the block definition.",
        Optional = true
      },ParamRelevance.Secondary),
      new ParamDefinition(new Param_String
      {
        Name = "URL",
        NickName = "U",
        Description = "The URL or hyperlink of the definition.",
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_String
      {
        Name = "URL Description",
        NickName = "Ud",
        Description = "The description of the URL or hyperlink of the definition.",
        Optional = true
      }, ParamRelevance.Secondary)
    };

    /// <summary>
    /// Same order as the inputs; SolveInstance writes them through an incrementing index, so the
    /// two must stay aligned. The objects output is created hidden.
    /// </summary>
    private static readonly ParamDefinition[ ] outputs = new ParamDefinition[ ]
    {
      new ParamDefinition(new Param_ModelInstanceDefinition
      {
        Name = "Block Definition",
        NickName = "Bd",
        Description = "Block Definition"
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_ModelObject
      {
        Name = "Objects",
        NickName = "O",
        Description = "Geometric objects used to define the block.",
        Access = GH_ParamAccess.list,
        Hidden = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "The name of the block definition."
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_String
      {
        Name = "Notes",
        NickName = "Nt",
        Description = "The description of the block definition."
      },ParamRelevance.Secondary),
      new ParamDefinition(new Param_String
      {
        Name = "URL",
        NickName = "U",
        Description = "The URL or hyperlink of the definition."
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_String
      {
        Name = "URL Description",
        NickName = "Ud",
        Description = "The description of the URL or hyperlink of the definition."
      }, ParamRelevance.Secondary)
    };

    protected override ParamDefinition[ ] Inputs => inputs;
    protected override ParamDefinition[ ] Outputs => outputs;

    public Component_ModelInstanceDefinition( ) : base
    (
      "Model Block Definition", "Block Definition",
      "Block Definition",
      ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory
    ) { }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // A false result from the definition, objects or name read ends the solve with no outputs
      // set; the three remaining text reads are unchecked and only applied when non-null.
      if(!TryGetData(DA, inputs[0].Param.Name, out GH_ModelInstanceDefinition instanceDefinition)) return;   
      if(!TryGetDataList(DA, inputs[1].Param.Name, out GH_ModelObject[ ] objects)) return;
      if(!TryGetData(DA, inputs[2].Param.Name, out string name)) return;   
      TryGetData(DA, inputs[3].Param.Name, out string notes);
      TryGetData(DA, inputs[4].Param.Name, out string url);
      TryGetData(DA, inputs[5].Param.Name, out string urlDescription);

      // The definition and the name string have different types, so ReferenceEquals is true only
      // when both are null: no definition and no name makes valid false.
      bool valid = !ReferenceEquals(instanceDefinition, name);
      // When only the definition input is shown, this block is skipped and the definition passes
      // through to the outputs unmodified.
      if (Params.Input.Count > 1)
      {
        // Shown only if something is wired to some input while neither a definition nor a name
        // arrived, pointing the user to the name needed for a new definition.
        if (!valid && Params.Input.Sum(x => x.SourceCount) > 0)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Blank,
            "Assign a text to 'Name' input in order to create a new block definition.");
        }

        if (name is not null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid block definition name.");
          return;
        }

        // A non-null but empty objects array still proceeds and replaces the objects with nothing,
        // so the message warns instead of stopping; a null array leaves existing objects
        // untouched.
        if (objects is not null && objects.Length == 0)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Blank,
            "Input parameter 'Objects' collected no data, resulting block definition will be empty.");
        }

        // Copying the incoming definition's attributes first keeps each field with no override;
        // for example, a definition plus only a new name keeps its objects, notes and URLs.
        var attributes = instanceDefinition?.ToAttributes() ?? new GH_ModelInstanceDefinition.Attributes();

        if (name           is not null) attributes.Name           = name;
        if (notes          is not null) attributes.Notes          = notes;
        if (url            is not null) attributes.Url            = url;
        if (urlDescription is not null) attributes.UrlDescription = urlDescription;
        if (objects        is not null) attributes.Objects        = objects;

        // The rebuilt definition replaces the incoming one, so every output below reflects the
        // overrides.
        instanceDefinition = attributes.ToGoo() as GH_ModelInstanceDefinition;
      }

      int o = 0;
      // Null unless a definition or name was given; the remaining outputs still read from
      // instanceDefinition through null-conditional access, giving null when it is null.
      TrySetData(DA, outputs[ o++ ].Param.Name, ( ) => valid ? instanceDefinition : null);
      TrySetDataList(DA, outputs[ o++ ].Param.Name, ( ) => instanceDefinition?.Objects);
      TrySetData(DA, outputs[ o++ ].Param.Name, ( ) => instanceDefinition?.Name);
      TrySetData(DA, outputs[ o++ ].Param.Name, ( ) => instanceDefinition?.Notes);
      TrySetData(DA, outputs[ o++ ].Param.Name, ( ) => instanceDefinition?.Url);
      TrySetData(DA, outputs[ o++ ].Param.Name, ( ) => instanceDefinition?.UrlDescription);
    }
  }
}
