/*
 * Takes an annotation geometry, optionally overrides its text, view orientation, text location and
 * wrapping, and outputs the edited annotation with the values it ends up with. The static input
 * and output definitions are exposed through Inputs and Outputs, and SolveInstance reads and
 * writes them by name in array order. The geometry is converted to a GH_AnnotationBase, copied if
 * the conversion handed back the input object, then handled by a branch for TextEntity, Leader or
 * Dimension. Each branch applies only the inputs that were given and fills the rest from the
 * annotation, so every output shows the final state. It then rebuilds the wrapper with the
 * original style and the current overrides.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Rhino.DocObjects;
using Rhino.Geometry;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Annotations
{
    public class Component_AnnotationText : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by an incrementing index, so the order here fixes which input
        /// lands in which variable. Only Annotation is required; an omitted optional input arrives
        /// as null and leaves that attribute unchanged.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Geometry()
            {
                Name = "Annotation",
                NickName = "A",
                Description = "The annotation"
            }),
            new ParamDefinition(new Param_String()
            {
                Name = "Text",
                NickName = "T",
                Description = "Text to be displayed in the annotation",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "View Oriented",
                NickName = "Vo",
                Description = "Display annotation text oriented always to view",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Point()
            {
                Name = "Location",
                NickName = "L",
                Description = "Annotation text location",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Wrap Text",
                NickName = "Wt",
                Description = "Enable/Disable text wrapping",
                Optional = true
            }, ParamRelevance.Tertiary),
            new ParamDefinition(new Param_Number()
            {
                Name = "Wrap Width",
                NickName = "Ww",
                Description = "Text wrapping width",
                Optional = true
            }, ParamRelevance.Tertiary),
        };

        /// <summary>
        /// These mirror the inputs in the same order, because the six TrySetData calls in
        /// SolveInstance walk this array by an incrementing index.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Geometry()
            {
                Name = "Annotation",
                NickName = "A",
                Description = "The annotation"
            }),
            new ParamDefinition(new Param_String()
            {
                Name = "Text",
                NickName = "T",
                Description = "Text displayed in the annotation",
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "View Oriented",
                NickName = "Vo",
                Description = "Display annotation text oriented always to view",
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Point()
            {
                Name = "Location",
                NickName = "L",
                Description = "Annotation text location",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Wrap Text",
                NickName = "Wt",
                Description = "Enable/Disable text wrapping",
            }, ParamRelevance.Tertiary),
            new ParamDefinition(new Param_Number()
            {
                Name = "Wrap Width",
                NickName = "Ww",
                Description = "Text wrapping width",
            }, ParamRelevance.Tertiary),
        };

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary | GH_Exposure.obscure; }
        }

        public override Guid ComponentGuid
        {
            // Grasshopper uses this GUID to find the component when a saved definition is loaded,
            // so it must stay constant.
            get { return new Guid("{08877DC8-0192-4052-AA81-EB9092BC2B9D}"); }
        }

        protected override Bitmap Icon
        {
            get { return Resources.AssignTextOverride_24x24; }
        }

        public Component_AnnotationText()
        : base("Annotation Text Overrides", "A-Text",
            "Manage annotation text attributes",
            ModuleOptions.ComponentsCategory, "Annotations")
        {
        }

        protected override ParamDefinition[] Inputs
        {
            get { return inputs; }
        }

        protected override ParamDefinition[] Outputs
        {
            get { return outputs; }
        }

        /// <summary>
        /// Reads all inputs, edits a copy of the annotation according to its concrete type, and
        /// publishes the result together with the derived text, orientation, location and wrap
        /// values.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index;

            index = 0;
            // If any read reports failure, the method returns before any output is set.
            if (!TryGetData(DA, inputs[index++].Param.Name, out IGH_GeometricGoo geometric))
                return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out string text))
                return;
            // The nullable out types let each branch tell an omitted input from a supplied false
            // or zero.
            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? textOriented))
                return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out Point3d? textLocation))
                return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out bool? wrapping))
                return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out double? wrappingWidth))
                return;


            GH_AnnotationBase annotationBase = null;

            // GH_Conversion.Both allows a primary or secondary conversion; if neither works, the
            // error branch at the end runs.
            if (GH_Convert.ToGHAnnotationBase(geometric, GH_Conversion.Both, ref annotationBase))
            {
                // When the converter returns the input object itself, it is duplicated so the
                // edits below never change the upstream data.
                if (annotationBase == geometric)
                    annotationBase = annotationBase.DuplicateAnnotation();

                var @base = annotationBase.Value;
                var styleOverride = annotationBase.Overrides;
                var style = annotationBase.Style;

                switch (@base)
                {
                    #region TextEntity

                    case TextEntity te:
                    {
                        // Text is assigned only when it differs from the current plain text with
                        // fields.
                        if (text != null && text != te.PlainTextWithFields)
                            te.PlainText = text;

                        if (textLocation != null)
                        {
                            // The point is projected onto the text plane and the plane is rebuilt
                            // with the same axes at the projected point. For example, on the world
                            // XY plane the point (2,3,5) gives u=2, v=3, and the new origin is
                            // (2,3,0).
                            if (te.Plane.ClosestParameter(textLocation.Value, out double u, out double v))
                                te.Plane = new Plane(te.Plane.PointAt(u, v), te.Plane.XAxis, te.Plane.YAxis);
                        }

                        // The Location output is always the plane origin, whether or not a
                        // location was given.
                        textLocation = te.Plane.Origin;

                        if (textOriented != null)
                        {
                            // The existing overrides, or defaults if there are none, are copied
                            // into editable attributes. Only the text orientation is changed, with
                            // true giving InView and false giving InPlane, and styleOverride is
                            // replaced.
                            ModelAnnotationStyle.Attributes styleAttrs = styleOverride?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();
                            AnnotationTextSettings.Attributes textAttrs = styleAttrs.TextSettings?.ToAttributes() ?? new AnnotationTextSettings.Attributes();
                            textAttrs.TextOrientation = textOriented.Value ? TextOrientation.InView : TextOrientation.InPlane;
                            styleAttrs.TextSettings = textAttrs;
                            styleOverride = styleAttrs;
                        }
                        else
                            textOriented = styleOverride?.TextSettings?.TextOrientation == TextOrientation.InView;

                        if (wrapping != null)
                            te.TextIsWrapped = wrapping.Value;

                        if (wrappingWidth != null)
                            te.FormatWidth = wrappingWidth.Value;

                        // Wrapping is redone after both the flag and the width are set, so a new
                        // width takes effect.
                        if (te.TextIsWrapped)
                            te.WrapText();

                        // A new wrapper is built from the edited entity, the original style and
                        // the possibly replaced overrides.
                        annotationBase = new GH_TextEntity(te, style) { Overrides = styleOverride };

                        break;
                    }

                    #endregion

                    #region Leader

                    case Leader le:
                    {
                        if (text != null && text != le.PlainTextWithFields)
                            le.PlainText = text;

                        // For leaders the location is not applied and textLocation is left as
                        // given, so the Location output echoes the input point or stays empty.
                        if (textLocation != null)
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'Text Location' is not supported on {@base.AnnotationType}");

                        if (textOriented != null)
                        {
                            ModelAnnotationStyle.Attributes styleAttrs = styleOverride?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();
                            // This is the same override pattern as for text entities, but it
                            // writes the leader settings section.
                            AnnotationLeaderSettings.Attributes leadAttrs = styleAttrs.LeaderSettings?.ToAttributes() ?? new AnnotationLeaderSettings.Attributes();
                            leadAttrs.TextOrientation = textOriented.Value ? TextOrientation.InView : TextOrientation.InPlane;
                            styleAttrs.LeaderSettings = leadAttrs;
                            styleOverride = styleAttrs;
                        }
                        else
                            textOriented = styleOverride?.LeaderSettings?.TextOrientation == TextOrientation.InView;

                        if (wrapping != null)
                            le.TextIsWrapped = wrapping.Value;

                        if (wrappingWidth != null)
                            le.FormatWidth = wrappingWidth.Value;

                        if (le.TextIsWrapped)
                            le.WrapText();

                        annotationBase = new GH_Leader(le, style) { Overrides = styleOverride };

                        break;
                    }

                    #endregion

                    #region Dimension

                    case Dimension di:
                    {
                        // Dimensions compare against PlainUserText, not against the text with
                        // fields.
                        if (text != null && di.PlainUserText != text)
                            di.PlainText = text;

                        if (textLocation != null)
                        {
                            // TextPosition is stored in plane coordinates, so the projected (u,v)
                            // pair is used directly.
                            if (di.Plane.ClosestParameter(textLocation.Value, out double u, out double v))
                                di.TextPosition = new Point2d(u, v);

                        }

                        // The 2D text position is mapped back to a world point for the Location
                        // output.
                        textLocation = di.Plane.PointAt(di.TextPosition.X, di.TextPosition.Y);

                        if (textOriented != null)
                        {
                            ModelAnnotationStyle.Attributes styleAttrs = styleOverride?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();
                            AnnotationDimensionSettings.Attributes dimAttrs = styleAttrs.DimensionSettings?.ToAttributes() ?? new AnnotationDimensionSettings.Attributes();
                            dimAttrs.TextOrientation = textOriented.Value ? TextOrientation.InView : TextOrientation.InPlane;
                            styleAttrs.DimensionSettings = dimAttrs;
                            styleOverride = styleAttrs;
                        }
                        else
                            textOriented = styleOverride?.DimensionSettings?.TextOrientation == TextOrientation.InView;

                        // Wrapping inputs are only warned about here, so the wrap outputs report
                        // the dimension's existing TextIsWrapped and FormatWidth.
                        if (wrapping != null)
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'Wrap Text' is not supported on {@base.AnnotationType}");
                        if (wrappingWidth != null)
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'Wrap Width' is not supported on {@base.AnnotationType}");

                        // The dimension is wrapped again through a primary conversion instead of a
                        // constructor, and the style and overrides are copied onto the result.
                        if (GH_Convert.ToGHAnnotationBase(@base, GH_Conversion.Primary, ref annotationBase))
                        {
                            annotationBase.Style = style;
                            annotationBase.Overrides = styleOverride;
                        }

                        break;
                    }

                    #endregion

                    // Any other annotation type gets a warning and leaves all outputs unset.
                    default:
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Unknown conversion from {geometric.TypeName} to Annotation.");
                        return;
                }

                if (annotationBase != null)
                {
                    index = 0;
                    // Values are passed as delegates in output order. Text, Wrap Text and Wrap
                    // Width are read from the rebuilt annotation, while orientation and location
                    // come from the locals set in the branch.
                    TrySetData(DA, outputs[index++].Param.Name, () => annotationBase);
                    TrySetData(DA, outputs[index++].Param.Name, () => annotationBase.PlainText);
                    TrySetData(DA, outputs[index++].Param.Name, () => textOriented);
                    TrySetData(DA, outputs[index++].Param.Name, () => textLocation);
                    TrySetData(DA, outputs[index++].Param.Name, () => annotationBase.Value.TextIsWrapped);
                    TrySetData(DA, outputs[index++].Param.Name, () => annotationBase.Value.FormatWidth);
                }
            }
            else
            {
                // A failed conversion is an error and leaves all outputs unset.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Data conversion failed from {geometric.TypeName} to Annotation.");
                return;
            };
        }
    }
}
