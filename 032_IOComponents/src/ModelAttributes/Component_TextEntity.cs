/*
 * Builds a Rhino text entity by merging its inputs with an optional bound entity and returns the
 * result split back into its parts. SolveInstance reads the four inputs in the order of the inputs
 * array. It resolves each property by precedence: explicit text settings, plane or text input
 * first, then the bound entity's value, then a fixed default. It checks the resolved enum values
 * and stops with a warning if any is out of range. It then derives a fresh text-settings object
 * from the finished entity and writes the four outputs in the order of the outputs array.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino.DocObjects;
using static Rhino.DocObjects.DimensionStyle;
using Rhino.Geometry;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// GH Component which represents an Annotation Text Entity
    /// </summary>
    public class Component_TextEntity : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by position through an incrementing index, so reordering the
        /// array changes which value each TryGetData call receives.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(
                new Param_TextEntity
                {
                    Name = "Text Entity",
                    NickName = "Te",
                    Description = "The Rhino text entity",
                    Optional = true
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Plane
                {
                    Name = "Plane",
                    NickName = "P",
                    Description = "Plane that this text entity lies on",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_String
                {
                    Name = "Text",
                    NickName = "T",
                    Description = "Plain text to be displayed in the text entity",
                    Optional = true,
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationTextSettings
                {
                    Name = "Text Settings",
                    NickName = "Ts",
                    Description = "Text Settings",
                    Optional = true
                },
                ParamRelevance.Secondary
            )
        };

        /// <summary>
        /// Written by position in SolveInstance, so the entries must stay in the same order as the
        /// TrySetData calls.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(
                new Param_TextEntity
                {
                    Name = "Text Entity",
                    NickName = "Te",
                    Description = "The Rhino text entity"
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Plane
                {
                    Name = "Plane",
                    NickName = "P",
                    Description = "Plane that this text entity lies on",
                    Hidden = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_String
                {
                    Name = "Text",
                    NickName = "T",
                    Description = "Plain text to be displayed in the text entity"
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_AnnotationTextSettings
                {
                    Name = "Text Settings",
                    NickName = "Ts",
                    Description = "Text Settings"
                },
                ParamRelevance.Secondary
            )
        };
        
        /// Gets the exposure of the gh component for exposure in the gh panel.
        public override GH_Exposure Exposure => GH_Exposure.primary;
    
        /// Gets the GUID of the gh component.
        public override Guid ComponentGuid => new Guid("{64fda9ad-68a6-4871-8031-ca71f6ba2a21}");

        /// Gets the icon for the gh component.
        protected override Bitmap Icon => UIUtility.LoadSVG("TextEntityAttribute");

        /// Gets an empty Text Entity component.
        public Component_TextEntity()
            : base("Text Entity", "Text Entity", "Text Entity", 
                ModuleOptions.ComponentsCategory, "Annotations")
        {
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var iParam = 0;
            // If the binding input cannot be read, the solve ends here and no output is set.
            if (!TryGetData(DA, inputs[iParam++].Param.Name, out GH_TextEntity bind))
            {
                return;
            }
            
            // The results of these reads are ignored; any value not supplied stays null and falls
            // through to the bound entity or the default in the merges below.
            TryGetData(DA, inputs[iParam++].Param.Name, out Plane? plane);
            TryGetData(DA, inputs[iParam++].Param.Name, out string text);
            TryGetData(DA, inputs[iParam++].Param.Name, out GH_AnnotationTextSettings textSettings);

            // Starts from a blank entity rather than editing the bound one, so the input object is
            // never changed. Justification is set only here and never taken from the inputs.
            var m_textEntity = new GH_TextEntity(
                new TextEntity
                {
                    Plane = Plane.WorldXY,
                    Justification = TextJustification.MiddleCenter,
                }
            );
            
            // The font is assigned only when a settings or bound font exists; otherwise the blank
            // entity keeps its own default font.
            if ((textSettings?.Font?.Value ?? bind?.Value?.Font) is Rhino.DocObjects.Font font)
            {
                m_textEntity.Value.Font = font;
            }
            // Each line takes the first non-null source: for example, settings height 2.5 and
            // bound height 3.0 give 2.5; if neither gives a height, the result is 1.0.
            m_textEntity.Value.TextHeight = textSettings?.TextHeight ?? bind?.Value?.TextHeight ?? 1.0;
            m_textEntity.Value.MaskEnabled = textSettings?.DrawTextMask ?? bind?.Value?.MaskEnabled ?? false;
            m_textEntity.Value.MaskColor = textSettings?.MaskColor ?? bind?.Value?.MaskColor ?? Color.Empty;
            m_textEntity.Value.MaskColorSource = textSettings?.MaskColorSource ?? bind?.Value?.MaskColorSource ?? MaskType.BackgroundColor;
            m_textEntity.Value.MaskFrame = textSettings?.MaskFrame ?? bind?.Value?.MaskFrame ?? MaskFrame.NoFrame;
            m_textEntity.Value.MaskOffset = textSettings?.MaskOffset ?? bind?.Value?.MaskOffset ?? 0.0;
            m_textEntity.Value.TextIsWrapped = textSettings?.TextIsWrapped ?? bind?.Value?.TextIsWrapped ?? false;
            m_textEntity.Value.FormatWidth = textSettings?.WrappingWidth ?? bind?.Value?.FormatWidth ?? 0.0;
            m_textEntity.Value.TextHorizontalAlignment = textSettings?.TextHorizontalAlignment ?? bind?.Value?.TextHorizontalAlignment ?? TextHorizontalAlignment.Center;
            m_textEntity.Value.TextVerticalAlignment = textSettings?.TextVerticalAlignment ?? bind?.Value?.TextVerticalAlignment ?? TextVerticalAlignment.Middle;
            // An explicit plane input wins over the bound entity's plane; the WorldXY set at
            // construction is the last fallback.
            m_textEntity.Value.Plane = plane ?? bind?.Value?.Plane ?? Plane.WorldXY;
            // This reads only the bound entity's mask colour source, not the text settings input,
            // so a colour source given through text settings does not affect this flag.
            m_textEntity.Value.MaskUsesViewportColor = bind?.Value?.MaskColorSource == MaskType.MaskColor; // Opinionated override, it just feels better to use viewport color this way
            // With no text from either source, the entity shows "Abc".
            m_textEntity.Value.PlainText = text ?? bind?.Value?.PlainText ?? "Abc";
            // Wrapping is re-applied whenever the resolved entity is wrapped, whichever source
            // supplied the flag.
            if (m_textEntity.Value.TextIsWrapped)
            {
                // This runs after PlainText and FormatWidth are assigned, so wrapping uses the
                // final text and width.
                m_textEntity.Value.WrapText();
            }
            
            // The merged enums can carry numeric values that match no named member. Each check
            // stops the solve with a warning, leaving every output unset.
            if (!Enum.IsDefined(typeof(MaskFrame), m_textEntity.Value.MaskFrame))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, 
                    $"'{m_textEntity.Value.MaskFrame}' is not a valid frame type.");
                    return;
            }
            if (!Enum.IsDefined(typeof(TextHorizontalAlignment), m_textEntity.Value.TextHorizontalAlignment))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                    $"'{m_textEntity.Value.TextHorizontalAlignment}' is not a valid horizontal text alignment value");
                    return;
            }
            if (!Enum.IsDefined(typeof(TextVerticalAlignment), m_textEntity.Value.TextVerticalAlignment))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                    $"'{m_textEntity.Value.TextVerticalAlignment}' is not a valid vertical text alignment value");
                    return;
            }
            
            // The output settings are rebuilt from the resolved entity, so they report the values
            // actually applied rather than echoing the settings input.
            var m_textSettings = new GH_AnnotationTextSettings.Attributes();
            m_textSettings.Font = new GH_ModelFont(m_textEntity.Value.Font) ?? textSettings?.Font;
            m_textSettings.TextHeight = m_textEntity.Value?.TextHeight ?? textSettings?.TextHeight;
            // TextGap has no counterpart on the entity and passes through from the settings input
            // unchanged, null if none was given.
            m_textSettings.TextGap = textSettings?.TextGap;
            m_textSettings.DrawTextMask = m_textEntity.Value?.MaskEnabled ?? textSettings?.DrawTextMask;
            m_textSettings.MaskColor = m_textEntity.Value?.MaskColor ?? textSettings?.MaskColor;
            m_textSettings.MaskColorSource = m_textEntity.Value?.MaskColorSource ?? textSettings?.MaskColorSource;
            m_textSettings.MaskFrame = m_textEntity.Value?.MaskFrame ?? textSettings?.MaskFrame;
            m_textSettings.MaskOffset = m_textEntity.Value?.MaskOffset ?? textSettings?.MaskOffset;
            m_textSettings.TextHorizontalAlignment = m_textEntity.Value?.TextHorizontalAlignment ?? textSettings?.TextHorizontalAlignment;
            m_textSettings.TextVerticalAlignment = m_textEntity.Value?.TextVerticalAlignment ?? textSettings?.TextVerticalAlignment;
            m_textSettings.FitText = textSettings?.FitText; // Not in TextEntity
            m_textSettings.TextIsWrapped = m_textEntity.Value?.TextIsWrapped ?? textSettings?.TextIsWrapped;
            m_textSettings.WrappingWidth = m_textEntity.Value?.FormatWidth ?? textSettings?.WrappingWidth;

            // Outputs are set through lambdas in array order: entity, plane, text, then the
            // derived settings.
            var iOut = 0;
            TrySetData(DA, outputs[iOut++].Param.Name, () => m_textEntity);
            TrySetData(DA, outputs[iOut++].Param.Name, () => m_textEntity.Value.Plane);
            TrySetData(DA, outputs[iOut++].Param.Name, () => m_textEntity.Value.PlainText);
            TrySetData(DA, outputs[iOut++].Param.Name, () => m_textSettings);
        }
    }
}
