/*
 * Lists the fonts installed on the system as a Grasshopper component, narrowed by optional family,
 * weight, style, stretch and flag inputs. RegisterInputParams declares seven optional inputs and
 * attaches named integer values to the weight, style and stretch inputs, with 0 labelled Any.
 * SolveInstance reads each input only when it holds data and keeps null otherwise. It then chains
 * one Where clause per input over ModelFont.InstalledFonts, where a null value, or a zero for the
 * integer inputs, disables that clause.
 */
using System;
using System.Dynamic;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;

using Rhino;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Query
{
    public sealed class QueryInstalledFonts : GH_Component
    {
        public override Guid ComponentGuid { get => new Guid("{c6d7093d-90a1-4cad-9533-c066222b322b}"); }
        public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;
        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("QueryFonts");

        public QueryInstalledFonts() : base("Query Installed Fonts", "Fonts", "Query for all available fonts",
            ModuleOptions.ComponentsCategory, "Annotations")
        { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // A Param_MatchText is used so that SolveInstance can later call MatchText on this
            // same parameter, with whatever matching method is set on it.
            pManager.AddParameter(new Param_MatchText
            {
                Name = "Font Family",
                NickName = "Ff",
                Description = "An optional font family name to filter. A wildcard (*) input will return all available fonts."
            });

            pManager[0].Optional = true;

            // The default 4 maps to Regular below, so a weight input left at its default keeps
            // only Regular fonts. Picking Any (0) keeps every weight.
            pManager.AddIntegerParameter("Font Weight", "W", "An optional font weight value to filter.", GH_ParamAccess.item, 4);

            pManager[1].Optional = true;

            // The parameter just added sits at index 1, so this pattern matches. Clearing first
            // leaves exactly the ten values 0 to 9 as named choices.
            if (Params.Input[1] is Param_Integer weight)
            {
                weight.ClearNamedValues();
                weight.AddNamedValue("Any", 0);
                weight.AddNamedValue("Thin", 1);
                weight.AddNamedValue("Ultralight", 2);
                weight.AddNamedValue("Light", 3);
                weight.AddNamedValue("Regular", 4);
                weight.AddNamedValue("Medium", 5);
                weight.AddNamedValue("Semibold", 6);
                weight.AddNamedValue("Bold", 7);
                weight.AddNamedValue("Ultrabold", 8);
                weight.AddNamedValue("Heavy", 9);
            }

            // Default 1 (Upright). SolveInstance compares these integers with the numeric value of
            // each font's Style.
            pManager.AddIntegerParameter("Font Style", "S", "An optional font style value to filter.", GH_ParamAccess.item, 1);

            pManager[2].Optional = true;

            if (Params.Input[2] is Param_Integer style)
            {
                style.ClearNamedValues();
                style.AddNamedValue("Any", 0);
                style.AddNamedValue("Upright", 1);
                style.AddNamedValue("Italic", 2);
                style.AddNamedValue("Oblique", 3);
            }

            pManager.AddIntegerParameter("Font Stretch", "St", "An optional font stretch value to filter.", GH_ParamAccess.item, 5);

            pManager[3].Optional = true;

            if (Params.Input[3] is Param_Integer stretch)
            {
                stretch.ClearNamedValues();
                stretch.AddNamedValue("Any", 0);
                stretch.AddNamedValue("Ultracondensed", 1);
                stretch.AddNamedValue("Extracondensed", 2);
                stretch.AddNamedValue("Condensed", 3);
                stretch.AddNamedValue("Semicondensed", 4);
                stretch.AddNamedValue("Medium", 5);
                stretch.AddNamedValue("Semiexpanded", 6);
                stretch.AddNamedValue("Expanded", 7);
                stretch.AddNamedValue("Extraexpanded", 8);
                stretch.AddNamedValue("Ultraexpanded", 9);
            }

            // Symbol defaults to false, so symbol fonts are excluded until the user changes it.
            // Single Stroke and Engraving have no default, so they stay unfiltered until given a
            // value.
            pManager.AddBooleanParameter("Symbol", "Sy", string.Empty, GH_ParamAccess.item, false);

            pManager[4].Optional = true;

            pManager.AddBooleanParameter("Single Stroke", "Ss", string.Empty, GH_ParamAccess.item);

            pManager[5].Optional = true;

            pManager.AddBooleanParameter("Engraving", "E", string.Empty, GH_ParamAccess.item);

            pManager[6].Optional = true;
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager) => pManager.AddParameter(new Param_ModelFont(), "Font", "F", "The resultant list of available fonts", GH_ParamAccess.list);

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // An empty input leaves its variable null, which means no filter. A failed read of
            // data that is present ends the solve with no output.
            var familyName = default(string);

            if (!Params.Input[0].VolatileData.IsEmpty && !DA.GetData(0, ref familyName))
                return;

            var weight = default(int?);

            if (!Params.Input[1].VolatileData.IsEmpty && !DA.GetData(1, ref weight))
                return;

            var style = default(int?);

            if (!Params.Input[2].VolatileData.IsEmpty && !DA.GetData(2, ref style))
                return;

            var stretch = default(int?);

            if (!Params.Input[3].VolatileData.IsEmpty && !DA.GetData(3, ref stretch))
                return;

            var isSymbol = default(bool?);

            if (!Params.Input[4].VolatileData.IsEmpty && !DA.GetData(4, ref isSymbol))
                return;

            var isSingleStroke = default(bool?);

            if (!Params.Input[5].VolatileData.IsEmpty && !DA.GetData(5, ref isSingleStroke))
                return;

            var isEngraving = default(bool?);

            if (!Params.Input[6].VolatileData.IsEmpty && !DA.GetData(6, ref isEngraving))
                return;

            // Index 0 is the Param_MatchText registered first, so this cast yields that parameter.
            var param = Params.Input[0] as Param_MatchText;

            // The clauses combine by AND. For example, weight 7 with style 0 and stretch 0 keeps
            // every font whose Weight value is 7 (Bold), at any style or stretch. Integer inputs
            // are narrowed to byte before comparison.
            DA.SetDataList(0, ModelFont.InstalledFonts
                .Where(x => param.MatchText(x.Value.FamilyName, familyName))
                .Where(x => !weight.HasValue || weight == 0 || (int)x.Value.Weight == (byte)weight)
                .Where(x => !style.HasValue || style == 0 || (int)x.Value.Style == (byte)style)
                .Where(x => !stretch.HasValue || stretch == 0 || (int)x.Value.Stretch == (byte)stretch)
                .Where(x => !isSymbol.HasValue || x.Value.IsSymbolFont == isSymbol)
                .Where(x => !isSingleStroke.HasValue || x.Value.IsSingleStrokeFont == isSingleStroke)
                .Where(x => !isEngraving.HasValue || x.Value.IsEngravingFont == isEngraving));
        }
    }
}
