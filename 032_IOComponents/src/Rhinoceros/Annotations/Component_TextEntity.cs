/*
 * Builds or edits a Rhino text entity and exposes its plane, plain text, annotation style and text
 * settings. SolveInstance reads an optional existing entity and the edit inputs. If any of plane,
 * text, style or settings has a value, it works on a shallow duplicate of the entity, or on a new
 * entity on the world XY plane. It then wraps the result in new goo with the chosen style and a
 * separate copy of the overrides. Unlike the dot component, a failed read of any input stops the
 * solve. Outputs are set, in table order, only when an entity exists at the end.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Types.Transforms;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino.Display;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Annotations
{
    public sealed class Component_TextEntity : Component_Annotation
    {
        /// <summary>
        /// Read in this order by SolveInstance's running index, so reordering entries changes which
        /// variable each input lands in.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_TextEntity() { Name = "Text Entity", NickName = "T", Description = "The Rhino text entity", Optional = true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Plane() { Name = "Plane", NickName = "P", Description = "Plane that this text entity lies on", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String() { Name = "Text", NickName = "Tx", Description = "Plain text to be displayed in the text entity", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelAnnotationStyle() { Name = "Style", NickName = "As", Description = "The annotation style.", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationTextSettings() { Name = "Text Settings", NickName = "Te", Description = "Text Settings", Optional = true }, ParamRelevance.Secondary),
        };

        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_TextEntity() { Name = "Text Entity", NickName = "T", Description = "The Rhino text entity" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Plane() { Name = "Plane", NickName = "P", Description = "Plane that this text entity lies on", Hidden = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_String() { Name = "Text", NickName = "Tx", Description = "Plain text to be displayed in the text entity" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelAnnotationStyle() { Name = "Style", NickName = "As", Description = "The annotation style." }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationTextSettings() { Name = "Text Settings", NickName = "Te", Description = "Text Settings" }, ParamRelevance.Secondary),
        };

        public override GH_Exposure Exposure => GH_Exposure.primary;

        public override Guid ComponentGuid => new Guid("{64fda9ad-68a6-4871-8031-ca71f6ba2a21}");

        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("TextEntityAttribute");

        public Component_TextEntity() : base("Text Entity", "Text", "Text Entity",
          ModuleOptions.ComponentsCategory, "Annotations")
        {
        }

        protected override ParamDefinition[] Inputs { get; } = inputs;

        protected override ParamDefinition[] Outputs { get; } = outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int idx = 0;
            GH_TextEntity textEntity;
            if (!TryGetData(DA, inputs[idx++].Param.Name, out textEntity)) return;

            Plane? plane;
            string text;
            ModelAnnotationStyle style;
            AnnotationTextSettings settings;
            // Each edit input is checked as well, so a single failing read ends the solve with no
            // outputs.
            if (!TryGetData(DA, inputs[idx++].Param.Name, out plane)) return;
            if (!TryGetData(DA, inputs[idx++].Param.Name, out text)) return;
            if (!TryGetData(DA, inputs[idx++].Param.Name, out style)) return;
            if (!TryGetData(DA, inputs[idx++].Param.Name, out settings)) return;

            // With no edit value, the incoming entity, if any, is passed through unchanged.
            if (AnyHasValue(plane, text, style, settings))
            {
                var value = textEntity?.Value.DuplicateShallow() as TextEntity;
                if (value is null)
                {
                    // A fresh entity is given world XY so it has a defined plane even when no
                    // plane input is given.
                    value = new TextEntity();
                    value.Plane = Plane.WorldXY;
                }

                if (plane.HasValue) value.Plane = plane.Value;

                // The overrides are copied and modified to avoid having overrides being changed in everything that
                // references it. (See: GH_AnnotationOverrides.ResetOverridesLocal)
                var overrides = textEntity?.Overrides;
                {
                    if (AnyHasValue(settings))
                    {
                        // Starting from the existing overrides keeps their other values; when
                        // there are none, a default attribute set is used.
                        var atb = overrides?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();
                        if (settings is not null) atb.TextSettings = settings;
                        overrides = atb;
                    }
                }

                // Creates new goo from value, style and overrides.
                textEntity = new GH_TextEntity(value, style ?? textEntity?.Style);
                // Overrides are assigned only when there are some, either the incoming ones or the
                // settings-based copy made above.
                if (overrides is not null) textEntity.Overrides = overrides;
                // Plain text is applied after the style and overrides are already on the new goo.
                if (text is not null) textEntity.PlainText = text;
                // An entity flagged as wrapped has its text wrapped again after the text and
                // settings changes.
                if (textEntity?.Value?.TextIsWrapped is true) textEntity.Value.WrapText();
            }

            if (textEntity is not null)
            {
                idx = 0;
                TrySetData(DA, outputs[idx++].Param.Name, () => textEntity);
                TrySetData(DA, outputs[idx++].Param.Name, () => textEntity.Value.Plane);
                TrySetData(DA, outputs[idx++].Param.Name, () => textEntity.PlainText);
                TrySetData(DA, outputs[idx++].Param.Name, () => textEntity.Style);
                // The settings output is null when the entity carries no overrides.
                TrySetData(DA, outputs[idx++].Param.Name, () => textEntity.Overrides?.TextSettings);
            }
        }
    }
}
