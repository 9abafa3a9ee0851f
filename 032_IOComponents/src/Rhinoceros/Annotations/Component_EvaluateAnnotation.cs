/*
 * Evaluates the field expressions in an annotation's text and outputs the resulting string.
 * SolveInstance reads one geometry item and casts it to an AnnotationBase. It formats the item's
 * PlainTextWithFields against the Rhino document that owns the referenced object, or against the
 * active document when no reference gives one. Input that is not an annotation raises a warning
 * and yields a null Text output.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.Geometry;
using Rhino.Runtime;
using ComponentObs = IOComponents.Properties.Resources;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

namespace IOComponents.Rhinoceros.Annotations
{
    public class Component_EvaluateAnnotation : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new Guid("{8e9ce0ba-8819-48fe-bc74-9b139914f219}");
        protected override Bitmap Icon => ComponentObs.EvaluateAnnotation_24x24;

        public Component_EvaluateAnnotation() : base("Evaluate Annotation Text", "Evaluate", "Get the annotation text with the text field expressions evaluated", ModuleOptions.ComponentsCategory, ModuleOptions.AnnotationsSubcategory) { }

        readonly static ParamDefinition[] inputs =
        {
            new ParamDefinition
            (
                new Param_Geometry()
                {
                    Name = "Annotation",
                    NickName = "A",
                    Description = "The annotation to evaluate"
                }
            )
        };
        protected override ParamDefinition[] Inputs => inputs;

        readonly static ParamDefinition[] outputs =
        {
            new ParamDefinition
            (
                new Param_String()
                {
                    Name = "Text",
                    NickName = "T",
                    Description = "The evaluated text of the annotation"
                }
            ),
        };
        protected override ParamDefinition[] Outputs => outputs;


        protected override void SolveInstance(Grasshopper.Kernel.IGH_DataAccess DA)
        {
            int index = 0;
            // Get inputs
            if(!TryGetData(DA, inputs[index++].Param.Name, out Grasshopper.Kernel.Types.IGH_GeometricGoo goo))
                return;

            // A null item writes no output at all, whereas a non-annotation item still writes a
            // null Text.
            if (goo == null) return;

            // Format inputs
            string result = null;
            if (goo.CastTo(out AnnotationBase annotationBase))
            {
                // Find annotation in doc if it exists
                RhinoDoc doc = null;
                // Referenced geometry carries an object reference, and its document is used so
                // that fields resolve against the document holding the object rather than
                // whichever one is active.
                if (goo is IGH_GeometricGooWithObjRef referencedGoo)
                {
                    // The ObjRef is disposed as soon as its document has been read.
                    using (var objRef = referencedGoo.GetObjRef())
                    {
                        if (objRef != null)
                            doc = objRef.Document;
                    }
                }
                // Formats the plain text, which still contains its field expressions. The active
                // Grasshopper Rhino document is used when no owning document was found.
                TextFields.TryFormat(annotationBase.PlainTextWithFields, doc ?? Grasshopper.Instances.ActiveRhinoDoc, out result);

            }
            else
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{goo}' is not a valid annotation type.");

            // Set Outputs
            TrySetData(DA, outputs[0].Param.Name, () => result);
        }
    }
}
