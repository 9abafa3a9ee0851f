/*
 * Turns Grasshopper model content into a temporary headless Rhino document and hands it to the
 * format-specific Export(RhinoDoc, string) of a subclass. It copies units and tolerances from the
 * document that owns the active object, then applies the content's units, user text, notes and
 * URL, and bakes each object. It then changes the current dimension style and layer away from the
 * one at index 0, adds default views when there are none, and only then calls the abstract Export.
 * Failures are reported as runtime messages on the active object: a warning for each object that
 * could not be baked and an error if writing fails.
 */
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Rhino;
using Rhino.DocObjects;
using System;
using System.Linq;

namespace IOComponents.Rhinoceros.FileIO
{
    internal abstract class DocumentModelExporter : ModelExporter
    {
        public override bool Export(ModelInstanceDefinition content, string filePath, IGH_ActiveObject activeObject)
        {
            // The headless document is disposed when this block ends, whether it ends by returning
            // or by throwing.
            using (var document = RhinoDoc.CreateHeadless(default))
            {
                // relatedDocument can be null when the active object has no document. The unit
                // copies run regardless, but the tolerances and scales below are copied only when
                // there is a source document.
                var relatedDocument = activeObject.OnPingDocument()?.RhinoDocument;
                ModelUnitSystem.Copy(relatedDocument, document, ActiveSpace.ModelSpace);
                ModelUnitSystem.Copy(relatedDocument, document, ActiveSpace.PageSpace);

                if (relatedDocument is object)
                {
                    document.ModelAbsoluteTolerance = relatedDocument.ModelAbsoluteTolerance;
                    document.ModelRelativeTolerance = relatedDocument.ModelRelativeTolerance;
                    document.ModelAngleToleranceRadians = relatedDocument.ModelAngleToleranceRadians;
                    document.ModelDistanceDisplayPrecision = relatedDocument.ModelDistanceDisplayPrecision;
                    document.PageAbsoluteTolerance = relatedDocument.PageAbsoluteTolerance;
                    document.PageRelativeTolerance = relatedDocument.PageRelativeTolerance;
                    document.PageAngleToleranceRadians = relatedDocument.PageAngleToleranceRadians;
                    document.PageDistanceDisplayPrecision = relatedDocument.PageDistanceDisplayPrecision;
                    document.ModelSpaceHatchScale = relatedDocument.ModelSpaceHatchScale;
                    document.ModelSpaceHatchScalingEnabled = relatedDocument.ModelSpaceHatchScalingEnabled;
                    document.ModelSpaceTextScale = relatedDocument.ModelSpaceTextScale;
                    document.ModelSpaceAnnotationScalingEnabled = relatedDocument.ModelSpaceAnnotationScalingEnabled;
                    document.LayoutSpaceAnnotationScalingEnabled = relatedDocument.LayoutSpaceAnnotationScalingEnabled;
                }

                // Units carried by the content override the copied model units and scale the
                // document. When Units is null the copied units stay.
                content.Units?.AdjustDocumentUnitSystem(document, ActiveSpace.ModelSpace, true);
                document.SetUserStrings(content.UserText);
                document.Notes = content.Notes;
                if (content.Url is object || content.UrlDescription is object)
                    document.SetModelUrl(content.Url ?? string.Empty, content.UrlDescription ?? string.Empty);

                foreach (var item in content.Objects)
                {
                    // A bake that fails only adds a warning. The remaining objects are still baked
                    // and the export still runs.
                    if (!((IGH_BakeAwareData)item).BakeGeometry(document, default, out _))
                        activeObject.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Failed to push '{item}'.");
                }

                // When there is more than one dimension style and the current one is not at index
                // 0, the first live, non-reference style other than index 0 becomes current and
                // the code tries to delete style 0. If that delete fails, style 0 is made current
                // again.
                if (document.DimStyles.Count > 1 && document.DimStyles.CurrentIndex != 0)
                {
                    var dimensionStyle = document.DimStyles.FirstOrDefault(x => !x.IsDeleted && !x.IsReference && x.Index != 0);
                    if (dimensionStyle is object)
                    {
                        document.DimStyles.SetCurrent(dimensionStyle.Index, true);
                        if (!document.DimStyles.Delete(0, true))
                            document.DimStyles.SetCurrent(0, true);
                    }
                }

                // For example, with the default layer at index 0 being current and a baked layer
                // at index 1, layer 1 becomes current and layer 0 is deleted. If the delete fails,
                // layer 0 is made current again.
                if (document.Layers.Count > 1 && document.Layers.CurrentLayerIndex == 0)
                {
                    var layer = document.Layers.FirstOrDefault(x => !x.IsDeleted && !x.IsReference && !x.IsReferenceParentLayer && x.Index != 0);
                    if (layer is object)
                    {
                        document.Layers.SetCurrentLayerIndex(layer.Index, true);
                        if (!document.Layers.Delete(0, true))
                            document.Layers.SetCurrentLayerIndex(0, true);
                    }
                }

                // Only a document with no views gets the default layout. Every standard view is
                // zoomed to the visible objects, and the first perspective view is set to shaded
                // and made active.
                if (!document.Views.Any())
                {
                    document.Views.DefaultViewLayout();
                    var boundingBox = document.Objects.BoundingBoxVisible;
                    foreach (var view in document.Views.GetStandardRhinoViews())
                        view.MainViewport.ZoomBoundingBox(boundingBox);
                    
                    var perspectiveView = document.Views.GetStandardRhinoViews().FirstOrDefault(x => x.MainViewport.IsPerspectiveProjection == true);
                    if (perspectiveView is object)
                    {
                        perspectiveView.MainViewport.DisplayMode = Rhino.Display.DisplayModeDescription.GetDisplayMode(Rhino.Display.DisplayModeDescription.ShadedId);
                        document.Views.ActiveView = perspectiveView;
                    }
                }

                // The subclass writes the fully prepared document. A false result gives an error
                // that names the path.
                if (Export(document, filePath))
                    return true;

                activeObject.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' could not be saved.");
                return false;

            }
        }

        /// <summary>
        /// Writes the prepared document to filePath and returns whether that succeeded.
        /// Implementations may change the document, for example its units, before writing.
        /// </summary>
        public abstract bool Export(RhinoDoc document, string filePath);
    }
}
