/*
 * Grasshopper component that lists the installed fonts, narrowed by a family-name pattern, weight,
 * style, stretch and three optional yes/no flags. Inputs are registered in a fixed order, and
 * SolveInstance reads them back by those same indices, so reordering one side breaks the other. A
 * filter that is switched off (0 for the numeric inputs, no data for the flags) lets every font
 * through. The matching fonts go to a single list output after duplicates are removed.
 */
using System;
using System.Drawing;
using System.Linq;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;

using Rhino;
using Rhino.Display;

namespace IOComponents.ModelAttributes.Components
{
  public class QueryModelFonts : GH_Component
  {
    public override Guid ComponentGuid => new Guid("{c6d7093d-90a1-4cad-9533-c066222b322b}");

    public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

    protected override Bitmap Icon => UIUtility.LoadSVG("QueryFonts");

    public QueryModelFonts() : base
    (
      "Query Installed Fonts",
      "Fonts",
      "Query for all available fonts",
      ModuleOptions.ComponentsCategory,
      "Annotations"
    )
    { }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddTextParameter("Font Family", "Ff", "An optional font family name to filter. A wildcard (*) input will return all available fonts.", GH_ParamAccess.item, "*");
      pManager[0].Optional = true;

      // With nothing connected, this input still supplies its default of Normal, so weight is
      // filtered unless a 0 is given explicitly; style and stretch behave the same with Upright
      // and Medium.
      pManager.AddIntegerParameter("Font Weight", "W", "An optional font weight value to filter. A '0' input will not filter by weight.", GH_ParamAccess.item, (int)Rhino.DocObjects.Font.FontWeight.Normal);
      pManager[1].Optional = true;

      pManager.AddIntegerParameter("Font Style", "S", "An optional font style value to filter. A '0' input will not filter by style.", GH_ParamAccess.item, (int)Rhino.DocObjects.Font.FontStyle.Upright);
      pManager[2].Optional = true;

      pManager.AddIntegerParameter("Font Stretch", "St", "An optional font stretch value to filter. A '0' input will not filter by stretch.", GH_ParamAccess.item, (int)Rhino.DocObjects.Font.FontStretch.Medium);
      pManager[3].Optional = true;

      // The three flag inputs have no default value, so they can be empty, and an empty input is
      // how "don't filter on this flag" is expressed.
      pManager.AddBooleanParameter("Symbol", "Sy", string.Empty, GH_ParamAccess.item);
      pManager[4].Optional = true;

      pManager.AddBooleanParameter("Single Stroke", "Ss", string.Empty, GH_ParamAccess.item);
      pManager[5].Optional = true;

      pManager.AddBooleanParameter("Engraving", "E", string.Empty, GH_ParamAccess.item);
      pManager[6].Optional = true;
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddParameter(new Param_ModelFont(), "Font", "F", "The resultant list of available fonts", GH_ParamAccess.list);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // These initial values are only fallbacks; the registered defaults normally overwrite them
      // when GetData succeeds.
      string fontFamily = "*";
      DA.GetData(0, ref fontFamily);

      int weight = 0;
      DA.GetData(1, ref weight);

      int style = 0;
      DA.GetData(2, ref style);

      int stretch = 0;
      DA.GetData(3, ref stretch);

      // The nullable stays null unless the input actually holds data, so null means the flag is
      // ignored rather than forced to false.
      bool? isSymbol = null;
      if (!Params.Input[4].VolatileData.IsEmpty)
        DA.GetData(4, ref isSymbol);

      bool? isSingleStroke = null;
      if (!Params.Input[5].VolatileData.IsEmpty)
        DA.GetData(5, ref isSingleStroke);

      bool? isEngraving = null;
      if (!Params.Input[6].VolatileData.IsEmpty)
        DA.GetData(6, ref isEngraving);

      // Each where clause passes when its filter is off, so with weight 0, style 0, stretch 0 and
      // no flags, only the family pattern narrows the list. With style set to Upright, only fonts
      // whose Style equals that value survive. Each integer is cast straight to the matching Rhino
      // font enum.
      var filteredFonts = from GH_ModelFont font in GH_ModelFont.InstalledFonts.OfType<GH_ModelFont>()
                          where Utility.LikeOperator(font.Value.FamilyName, fontFamily)
                          where weight == 0 || font.Value.Weight == (Rhino.DocObjects.Font.FontWeight)weight
                          where style == 0 || font.Value.Style == (Rhino.DocObjects.Font.FontStyle)style
                          where stretch == 0 || font.Value.Stretch == (Rhino.DocObjects.Font.FontStretch)stretch
                          where !isSymbol.HasValue || font.Value.IsSymbolFont == isSymbol.Value
                          where !isSingleStroke.HasValue || font.Value.IsSingleStrokeFont == isSingleStroke.Value
                          where !isEngraving.HasValue || font.Value.IsEngravingFont == isEngraving.Value
                          select font;

      // Distinct drops fonts that compare equal under GH_ModelFont's equality before the list is
      // written.
      DA.SetDataList(0, filteredFonts.Distinct());
    }
  }
}
