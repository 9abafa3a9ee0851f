/*
 * Builds or edits a Rhino model hatch pattern from optional inputs and splits the result back into
 * its name, description and hatch lines. SolveInstance reads the inputs by their position in the
 * inputs array. When more than one input is shown, it copies the attributes of any incoming
 * pattern, replaces only the fields whose inputs gave non-null values, and converts the attributes
 * back into a pattern. When only one input is shown, the incoming pattern passes through
 * unchanged. The outputs are then read from that pattern in the order of the outputs array.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Rhino;
using Rhino.DocObjects;

namespace IOComponents.ModelAttributes
{
  public class Component_ModelHatchPattern : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.tertiary;
    public override Guid ComponentGuid => new Guid("{67b2a54a-e2f9-4911-a0cc-eae7e7e06f65}");
    protected override Bitmap Icon => UIUtility.LoadSVG("HatchPatternAttribute");

    /// <summary>
    /// SolveInstance reads these by index (0 pattern, 1 name, 2 description, 3 lines), so
    /// reordering this array changes which value each read gets.
    /// </summary>
    private static readonly ParamDefinition[ ] inputs = new ParamDefinition[ ]
    {
      new ParamDefinition(new Param_ModelHatchPattern
      {
        Name = "Hatch Pattern",
        NickName = "P",
        Description = "The Rhino model hatch pattern.",
        Optional = true
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "The name of the hatch pattern",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_String
      {
        Name = "Description",
        NickName = "D",
        Description = "The description of the hatch pattern",
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_ModelHatchLine
      {
        Name = "Hatch Lines",
        NickName = "L",
        Description = "A list of hatch lines which define the pattern.",
        Optional = true,
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary)
    };

    /// <summary>
    /// Order must match the incrementing index in SolveInstance, which writes pattern, name,
    /// description and lines in this sequence.
    /// </summary>
    private static readonly ParamDefinition[ ] outputs = new ParamDefinition[ ]
    {
      new ParamDefinition(new Param_ModelHatchPattern
      {
        Name = "Hatch Pattern",
        NickName = "P",
        Description = "The Rhino model hatch pattern."
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "The name of the hatch pattern"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_String
      {
        Name = "Description",
        NickName = "D",
        Description = "The description of the hatch pattern"
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_ModelHatchLine
      {
        Name = "Hatch Lines",
        NickName = "L",
        Description = "A list of hatch lines which define the pattern.",
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary)
    };

    protected override ParamDefinition[ ] Inputs => inputs;
    protected override ParamDefinition[ ] Outputs => outputs;

    public Component_ModelHatchPattern( ) : base
    (
      "Model Hatch Pattern", "Hatch Pattern",
      "Model Hatch Pattern",
      ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory
    ) { }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // A false result from either of the first two reads ends the solve before any output is set;
      // the description and lines reads are not checked, and their values are only applied when
      // non-null.
      if (!TryGetData(DA, inputs[ 0 ].Param.Name, out GH_ModelHatchPattern hatchPattern)) return;
      if (!TryGetData(DA, inputs[ 1 ].Param.Name, out string name)) return;
      TryGetData(DA, inputs[ 2 ].Param.Name, out string description);
      TryGetDataList(DA, inputs[ 3 ].Param.Name, out GH_ModelHatchLine[ ] patternLines);

      // The two references have different types, so they are equal only when both are null; for
      // example, no pattern and no name gives valid = false, while a name alone gives true.
      bool valid = !ReferenceEquals(hatchPattern, name);
      // With only the pattern input shown, the whole edit step is skipped and the incoming pattern
      // reaches the outputs as received.
      if (Params.Input.Count > 1)
      {
        // The hint appears only when some input is wired yet neither a pattern nor a name arrived,
        // so an unwired component stays quiet.
        if (!valid && Params.Input.Sum(x => x.SourceCount) > 0)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Blank,
            "Assign a text to 'Name' input in order to create a new hatch pattern.");
        }

        if (name is not null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid hatch pattern name.");
          return;
        }

        // Starting from the incoming pattern's attributes keeps every field that no input
        // overrides; with no pattern, a fresh attribute set is the base.
        var attributes = hatchPattern?.ToAttributes() ?? new GH_ModelHatchPattern.Attributes();

        if (name       is not null) attributes.Name  = name;
        if (description is not null) attributes.Notes = description;
        if (patternLines is not null) attributes.Lines = patternLines;

        hatchPattern = attributes.ToGoo() as GH_ModelHatchPattern;
      }

      int o = 0;
      // The pattern output is null when valid is false, but the name, notes and lines outputs
      // still read from hatchPattern, which the edit step may have rebuilt.
      TrySetData(DA, outputs[ o++ ].Param.Name, ( ) => valid ? hatchPattern : null);
      TrySetData(DA, outputs[ o++ ].Param.Name, ( ) => hatchPattern?.Name);
      TrySetData(DA, outputs[ o++ ].Param.Name, ( ) => hatchPattern?.Notes);
      TrySetDataList(DA, outputs[ o++ ].Param.Name, ( ) => hatchPattern?.Lines);
    }
  }
}
