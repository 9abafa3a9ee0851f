/*
 * Builds a Rhino text dot from an optional existing dot plus optional overrides for location,
 * primary text, secondary text, height and font, then outputs the new dot and each resolved
 * property. Inputs and outputs are matched by position in two static arrays, which SolveInstance
 * reads and writes in the same order. Each property takes its explicit input first, then the
 * incoming dot's value, then a fixed default.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace IOComponents.ModelAttributes
{
    public class Component_TextDot : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.primary;

        public override Guid ComponentGuid => new Guid("{2DA6CC22-3B17-40ff-909A-162F77A7D532}");
        protected override Bitmap Icon => UIUtility.LoadSVG("TextDotAttribute");

        public Component_TextDot() : base("Text Dot", "Text Dot", "Text Dot", ModuleOptions.ComponentsCategory,
            "Annotations")
        {
        }

        /// <summary>
        /// All inputs are optional. Their order matters, because SolveInstance looks up each name
        /// by advancing an index, so reordering entries changes which value each TryGetData call
        /// receives.
        /// </summary>
        private static readonly ParamDefinition[] inputs = {
            new ParamDefinition(new Param_TextDot
            {
                Name = "Text Dot",
                NickName = "Td",
                Description = "The Rhino text dot",
                Optional = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Location",
                NickName = "L",
                Description = "Location of the text dot",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String
            {
                Name = "Primary Text",
                NickName = "T",
                Description = "Primary text to be displayed in the text dot",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String
            {
                Name = "Secondary Text",
                NickName = "Tx",
                Description = "Secondary text for the text dot",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Integer
            {
                Name = "Text Height",
                NickName = "H",
                Description = "Text Height",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelFont
            {
                Name = "Font",
                NickName = "F",
                Description = "Typography font",
                Optional = true,
            }, ParamRelevance.Secondary)
        };

        /// <summary>
        /// Mirrors the input order one for one, so SolveInstance can walk both arrays with the same
        /// index pattern. The Location output is hidden.
        /// </summary>
        private static readonly ParamDefinition[] outputs =

        {
            new ParamDefinition(new Param_TextDot
            {
                Name = "Text Dot",
                NickName = "Td",
                Description = "The Rhino text dot"
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Location",
                NickName = "L",
                Description = "Location of the text dot",
                Hidden = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String
            {
                Name = "Primary Text",
                NickName = "T",
                Description = "Primary text to be displayed in the text dot"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String
            {
                Name = "Secondary Text",
                NickName = "Tx",
                Description = "Secondary text for the text dot"
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Integer
            {
                Name = "Text Height",
                NickName = "H",
                Description = "Text Height"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelFont
            {
                Name = "Font",
                NickName = "F",
                Description = "Typography font"
            }, ParamRelevance.Secondary)
        };

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var _index = 0;
            // When TryGetData reports false for the Text Dot input, the method returns before any
            // output is set. Later reads ignore their result and leave their nullable or reference
            // variables to drive the fallbacks below.
            if (!TryGetData(DA, inputs[_index++].Param.Name, out GH_TextDot textTag)) return;
            TryGetData(DA, inputs[_index++].Param.Name, out Point3d? location);
            TryGetData(DA, inputs[_index++].Param.Name, out string primaryText);
            TryGetData(DA, inputs[_index++].Param.Name, out string secondaryText);
            TryGetData(DA, inputs[_index++].Param.Name, out int? fontHeight);
            TryGetData(DA, inputs[_index++].Param.Name, out GH_ModelFont font);

            // A new TextDot receives every assignment below, so the incoming dot's own value is
            // never written to here.
            var textDot = new TextDot(string.Empty, Point3d.Origin);
            var m_textDot = new GH_TextDot(textDot);
            // Takes the explicit location, then the incoming dot's point, then the origin. For
            // example, with no location and an incoming dot at (1,2,3) the result is (1,2,3). With
            // neither, it is (0,0,0).
            m_textDot.Value.Point = location ?? textTag?.Value?.Point ?? Point3d.Origin;
            // Only null falls through, so an empty string on the input still replaces the incoming
            // dot's text. With neither source, the text becomes "A".
            m_textDot.Value.Text = primaryText ?? textTag?.Value?.Text ?? "A";
            m_textDot.Value.SecondaryText = secondaryText ?? textTag?.Value?.SecondaryText ?? string.Empty;
            // Height falls back to the incoming dot's FontHeight, then to 14.
            m_textDot.Value.FontHeight = fontHeight ?? textTag?.Value?.FontHeight ?? 14;
            // The font input contributes its EnglishQuartetName. With no font input and no
            // incoming dot, FontFace stays null.
            m_textDot.Value.FontFace = font?.Value.EnglishQuartetName ?? textTag?.Value?.FontFace ?? null;

            // Resets the index so the outputs are written in the same order the inputs were read.
            _index = 0;
            // Each value is passed as a lambda over m_textDot, which is fully assigned by this
            // point, so every output reflects the resolved values.
            TrySetData(DA, outputs[_index++].Param.Name, () => m_textDot);
            TrySetData(DA, outputs[_index++].Param.Name, () => m_textDot.Value.Point);
            TrySetData(DA, outputs[_index++].Param.Name, () => m_textDot.Value.Text);
            TrySetData(DA, outputs[_index++].Param.Name, () => m_textDot.Value.SecondaryText);
            TrySetData(DA, outputs[_index++].Param.Name, () => m_textDot.Value.FontHeight);
            // Wraps the resolved face name in a new GH_ModelFont, even when FontFace is null.
            TrySetData(DA, outputs[_index++].Param.Name, () => new GH_ModelFont(m_textDot.Value.FontFace));
        }
    }
}
