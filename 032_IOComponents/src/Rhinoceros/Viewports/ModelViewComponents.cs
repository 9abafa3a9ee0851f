/*
 * Two Grasshopper components build or edit Rhino viewport data. The Model View component starts
 * from an incoming model view, or from a default perspective camera, and replaces projection,
 * camera plane, target distance and frustum extents with any optional inputs that are set. It then
 * outputs the resulting view and reads each property back from it. The Model Viewport component
 * passes an existing model-space viewport through, or rebuilds one from its attributes when a
 * name, view, display mode or construction plane is supplied. Both components read inputs and
 * write outputs by stepping an index through their static parameter tables, so the order of the
 * TryGetData and TrySetData calls must match the order of those tables.
 */
using System;
using System.Drawing;
using System.Linq;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;

using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;

namespace IOComponents.Rhinoceros.Viewports
{
    /// <summary>
    /// Creates a model view.
    /// </summary>
    public class Component_ModelView : ZuiComponent
    {
        ///<inheritdoc/>
        public override GH_Exposure Exposure => GH_Exposure.primary;

        ///<inheritdoc/>
        public override Guid ComponentGuid => new Guid( "{17f44ecd-76b0-4074-87f0-d96aa62a13ac}" );

        ///<inheritdoc/>
        protected override Bitmap Icon => BitmapExtension.LoadSVG( "ViewportFrameAttributes" );

        /// <summary>
        /// Initializes a new instance of the <see cref="Component_ModelView"/> class.
        /// </summary>
        public Component_ModelView()
            : base(
                  "Model View",
                  "View",
                  "Model View",
                  ModuleOptions.ComponentsCategory,
                  ModuleOptions.ViewportsSubcategory
                )
        { }

        /// <summary>
        /// SolveInstance reads these by position through an incrementing index, so reordering
        /// entries changes which value each read receives. Every input is optional, so the
        /// component still produces a view when nothing is connected.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(
                new Param_ModelView()
                {
                    Name = "View",
                    NickName = "V",
                    Description = "The model view",
                    Optional = true
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_String()
                {
                    Name = "Title",
                    NickName = "T",
                    Description = "The title of the named view",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Boolean
                {
                    Name = "Perspective",
                    NickName = "P",
                    Description = "Determines whether the viewing projection is perspective (true) or parallel (false).",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Plane()
                {
                    Name = "Location",
                    NickName = "L",
                    Description = "The camera location",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Number()
                {
                    Name = "Target",
                    NickName = "T",
                    Description = "The target distance from the camera location",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Interval()
                {
                    Name = "X Extents",
                    NickName = "X",
                    Description = "Viewport frame width",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Interval()
                {
                    Name = "Y Extents",
                    NickName = "Y",
                    Description = "Viewport frame height",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Interval()
                {
                    Name = "Z Extents",
                    NickName = "Z",
                    Description = "Viewport frame depth.",
                    Optional = true
                },
                ParamRelevance.Secondary
            )
        };

        /// <summary>
        /// Mirrors the input table one to one, so each property can be fed back into another
        /// instance; the Location plane is hidden by default.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(
                new Param_ModelView()
                {
                    Name = "View",
                    NickName = "V",
                    Description = "The model view"
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_String()
                {
                    Name = "Title",
                    NickName = "T",
                    Description = "The title of the named view"
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Boolean
                {
                    Name = "Perspective",
                    NickName = "P",
                    Description = "Determines whether the viewing projection is perspective (true) or parallel (false)."
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Plane()
                {
                    Name = "Location",
                    NickName = "L",
                    Description = "The camera location",
                    Hidden = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Number()
                {
                    Name = "Target",
                    NickName = "T",
                    Description = "The target distance from the camera location"
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Interval()
                {
                    Name = "X Extents",
                    NickName = "X",
                    Description = "Viewport frame width"
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Interval()
                {
                    Name = "Y Extents",
                    NickName = "Y",
                    Description = "Viewport frame height"
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Interval()
                {
                    Name = "Z Extents",
                    NickName = "Z",
                    Description = "Viewport frame depth."
                },
                ParamRelevance.Secondary
            )
        };

        ///<inheritdoc/>
        protected override ParamDefinition[] Inputs => inputs;

        ///<inheritdoc/>
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Builds the fallback camera used when no view is supplied: a perspective projection whose
        /// frustum is given in millimetres and scaled to the active document's model units.
        /// </summary>
        private static ViewportInfo DefaultViewportInfo()
        {
            // Without an active document the scale stays 1, so the millimetre numbers are used as
            // they stand.
            var toActiveModelUnit = 1.0;
            if (Instances.ActiveRhinoDoc is RhinoDoc doc)
                toActiveModelUnit = LengthUnit.Scale(LengthUnit.Millimeters, doc.ModelUnits);

            var viewportInfo = new ViewportInfo
            {
                IsPerspectiveProjection = true
            };

            // Left, right, bottom, top, near and far: a 36 by 24 frame (aspect 1.5) with near 50
            // and far 5000, each multiplied by the unit factor.
            viewportInfo.SetFrustum(
                -18.0 * toActiveModelUnit, 18.0 * toActiveModelUnit,
                -12.0 * toActiveModelUnit, 12.0 * toActiveModelUnit,
                50.0 * toActiveModelUnit, 5000.0 * toActiveModelUnit
            );

            return viewportInfo;
        }

        ///<inheritdoc/>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var inputIndex = 0;

            // The binding View input is read first; if this read fails, the solve ends before any
            // output is set.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelView? inView))
                return;

            // The remaining reads ignore their result, so an unset input stays null and the
            // matching property of the starting viewport is kept.
            TryGetData(DA, inputs[inputIndex++].Param.Name, out string? inTitle);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? inPerspective);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Plane? inLocation);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? inTarget);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Interval? inXExtents);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Interval? inYExtents);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Interval? inZExtents);

            // Works on the ViewportInfo returned for the input view, or on the default camera when
            // there is no view.
            var viewportInfo = inView?.ToViewportInfo()
                ?? DefaultViewportInfo();

            // The distance comes from the input or the current viewport and is clamped to at least
            // RhinoMath.Epsilon, so zero or negative input (for example -5) becomes a tiny
            // positive distance. The projection change and the camera placement below both use
            // this value.
            inTarget = Math.Max(
                inTarget ?? viewportInfo.TargetDistance(true),
                RhinoMath.Epsilon
            );

            // The projection is only switched when the requested kind differs from the current
            // one; a matching or unset value leaves the viewport as it is.
            if (inPerspective.HasValue && viewportInfo.IsPerspectiveProjection != inPerspective.Value)
            {
                // Perspective uses the target distance, a symmetric frustum and a 50 lens length;
                // parallel keeps the frustum symmetric as well.
                if (inPerspective.Value)
                    viewportInfo.ChangeToPerspectiveProjection(inTarget.Value, true, 50.0);
                else
                    viewportInfo.ChangeToParallelProjection(true);
            }

            // The plane's origin becomes the camera position, its Y axis becomes the camera up,
            // and the camera looks along the plane's negative Z axis.
            if (inLocation.HasValue)
            {
                // Scaled by the target distance: for the world XY plane and target 10 the
                // direction is (0,0,-10).
                var cameraDirection = inLocation.Value.ZAxis * -inTarget.Value;
                var cameraUp = inLocation.Value.YAxis;
                viewportInfo.SetCameraLocation(inLocation.Value.Origin);
                viewportInfo.SetCameraDirection(cameraDirection);
                viewportInfo.SetCameraUp(cameraUp);
                // Unitizing after the camera has been given the direction makes the target point
                // land exactly the target distance away, so in the example above the target is
                // (0,0,-10).
                cameraDirection.Unitize();
                viewportInfo.TargetPoint = viewportInfo.CameraLocation + cameraDirection * inTarget.Value;
            }

            // Missing extents are taken from the current frustum so SetFrustum always receives all
            // six values; setting only X Extents keeps the current height and depth.
            inXExtents ??= new Interval(viewportInfo.FrustumLeft, viewportInfo.FrustumRight);
            inYExtents ??= new Interval(viewportInfo.FrustumBottom, viewportInfo.FrustumTop);

            // Depth defaults to the current near and far distances.
            inZExtents ??= new Interval(viewportInfo.FrustumNear, viewportInfo.FrustumFar);

            // The near distance is raised to the viewport's perspective minimum, or to 1e-9 for
            // parallel views, so an input such as 0..100 still gives a positive near plane. When
            // SetFrustum returns false, the screen port is not changed.
            if (viewportInfo.SetFrustum(
                inXExtents.Value.Min, inXExtents.Value.Max,
                inYExtents.Value.Min, inYExtents.Value.Max,
                Math.Max(inZExtents.Value.Min, viewportInfo.IsPerspectiveProjection ? viewportInfo.PerspectiveMinNearDist : 1e-9),
                inZExtents.Value.Max
            ))
            {
                // Keep the frame width and set the height from the frustum aspect, so the pixel
                // rectangle matches the new extents. Example: width 1000 with a 36 by 24 frustum
                // (aspect 36/24) gives height 667. This only runs when SetFrustum accepts the
                // values.
                viewportInfo.ScreenPort = new System.Drawing.Rectangle(0, 0, viewportInfo.ScreenPort.Width, (int)Math.Round(viewportInfo.ScreenPort.Width / viewportInfo.FrustumAspect));
            }

            // The title input wins over the incoming view's title; with neither the title is null.
            var outModelView = new ModelView(
                viewportInfo,
                inTitle ?? inView?.Title
            );

            // Outputs follow the output table order and report values read back from the final
            // viewport, not the raw inputs.
            var i = 0;
            TrySetData(DA, outputs[i++].Param.Name, () => outModelView);
            TrySetData(DA, outputs[i++].Param.Name, () => outModelView.Title);
            TrySetData(DA, outputs[i++].Param.Name, () => viewportInfo.IsPerspectiveProjection);
            // Built from the camera's X and Y axes, so the plane's Z points opposite the view
            // direction and matches the Location input convention, which lets the plane
            // round-trip.
            TrySetData(DA, outputs[i++].Param.Name, () => new Plane(viewportInfo.CameraLocation, viewportInfo.CameraX, viewportInfo.CameraY));
            // Recomputed from the viewport rather than taken from the clamped input value.
            TrySetData(DA, outputs[i++].Param.Name, () => viewportInfo.TargetDistance(true));
            TrySetData(DA, outputs[i++].Param.Name, () => new Interval(viewportInfo.FrustumLeft, viewportInfo.FrustumRight));
            TrySetData(DA, outputs[i++].Param.Name, () => new Interval(viewportInfo.FrustumBottom, viewportInfo.FrustumTop));
            TrySetData(DA, outputs[i++].Param.Name, () => new Interval(viewportInfo.FrustumNear, viewportInfo.FrustumFar));
        }
    }

    /// <summary>
    /// Creates a model viewport.
    /// </summary>
    public class Component_ModelViewport : ZuiComponent
    {
        ///<inheritdoc/>
        public override GH_Exposure Exposure => GH_Exposure.secondary;

        ///<inheritdoc/>
        public override Guid ComponentGuid => new Guid( "{d79e5455-9dc8-4ecb-9fa2-fe511258841e}" );

        ///<inheritdoc/>
        protected override Bitmap Icon => BitmapExtension.LoadSVG( "ViewportAttributes" );

        /// <summary>
        /// Initializes a new instance of the <see cref="Component_ModelViewport"/> class.
        /// </summary>
        public Component_ModelViewport()
            : base(
                  "Model Viewport",
                  "Model Viewport",
                  "Model Viewport",
                  ModuleOptions.ComponentsCategory,
                  ModuleOptions.ViewportsSubcategory
                )
        { }

        /// <summary>
        /// Read positionally, with Viewport as the binding input and Name as the key for creating a
        /// new viewport.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(
                new Param_ModelSpaceViewport()
                {
                    Name = "Viewport",
                    NickName = "Vp",
                    Description = "The Rhino viewport",
                    Optional = true
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_String()
                {
                    Name = "Name",
                    NickName = "N",
                    Description = "The name of the viewport",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_ModelView()
                {
                    Name = "View",
                    NickName = "V",
                    Description = "The view orientation",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_ModelDisplayMode()
                {
                    Name = "Display Mode",
                    NickName = "Dm",
                    Description = "The viewport's display mode",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_ModelConstructionPlane()
                {
                    Name = "CPlane",
                    NickName = "Cp",
                    Description = "The view's construction plane",
                    Optional = true
                },
                ParamRelevance.Primary
            )
        };

        /// <summary>
        /// Same order as the inputs; View and CPlane are hidden by default.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(
                new Param_ModelSpaceViewport()
                {
                    Name = "Viewport",
                    NickName = "Vp",
                    Description = "The Rhino viewport"
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_String()
                {
                    Name = "Name",
                    NickName = "N",
                    Description = "The name of the viewport"
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_ModelView()
                {
                    Name = "View",
                    NickName = "V",
                    Description = "The view orientation",
                    Hidden = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_ModelDisplayMode()
                {
                    Name = "Display Mode",
                    NickName = "Dm",
                    Description = "The view's display mode",
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_ModelConstructionPlane()
                {
                    Name = "CPlane",
                    NickName = "Cp",
                    Description = "The view's construction plane",
                    Hidden = true
                },
                ParamRelevance.Primary
            )
        };

        ///<inheritdoc/>
        protected override ParamDefinition[] Inputs => inputs;

        ///<inheritdoc/>
        protected override ParamDefinition[] Outputs => outputs;

        ///<inheritdoc/>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Index into the input table, advanced once per read so each read matches the next
            // entry.
            var inputIndex = 0;

            // Both the binding Viewport input and the Name input end the solve without output when
            // their read fails.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelSpaceViewport? inViewport))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out string? inName))
                return;

            // View, display mode and construction plane stay null when unset and leave the
            // matching attribute as it is.
            TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelView? inView);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelDisplayMode? inDisplayMode);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelConstructionPlane? inConstructionPlane);

            // A viewport can only be identified by an incoming viewport or a name. Without either,
            // a viewport is still built from the other inputs, but the Viewport output is set to
            // null.
            var valid = inViewport is object || inName is object;

            // With only a viewport connected, this block is skipped and the viewport passes
            // straight through to the outputs.
            if (AnyHasValue(inName, inView, inDisplayMode, inConstructionPlane))
            {
                // The warning does not stop the solve; the other outputs still carry values.
                if (!valid)
                    AddRuntimeMessage
                    (
                        GH_RuntimeMessageLevel.Warning,
                        "Assign a 'Name' to create a new viewport,\r\nor use the 'Viewport' input to modify an existing one."
                    );

                // An invalid name is an error and ends the solve with no outputs.
                if (inName != null && !ModelComponent.IsValidComponentName(inName))
                {
                    AddRuntimeMessage(
                        GH_RuntimeMessageLevel.Error,
                        $"'{inName}' is not a valid viewport name."
                    );

                    return;
                }

                // Edits start from the existing viewport's attributes, or from fresh standard
                // viewport attributes when no viewport is given.
                var attributes = inViewport?.ToAttributes() ?? new ModelStandardViewport.Attributes();

                if (inName != null)
                    attributes.Name = (ModelContentName) inName;

                // The view is rebuilt from its ViewportInfo and titled with the attributes' Path,
                // so the incoming view's own title is not kept.
                if (inView != null)
                    attributes.View = new ModelView(inView.ToViewportInfo(), (string) attributes.Path);

                if (inDisplayMode != null)
                    attributes.DisplayMode = inDisplayMode;

                if (inConstructionPlane != null)
                    attributes.ConstructionPlane = inConstructionPlane;

                // The as-cast yields null when the attributes produce some other model type, and
                // in that case the output block below is skipped.
                inViewport = attributes.ToModelData() as ModelSpaceViewport;
            }

            // Outputs are only written when there is a viewport, whether passed in or built above.
            if (inViewport != null)
            {
                var i = 0;
                // The viewport itself is withheld when it has no name or source, while its name,
                // view, display mode and construction plane are still output.
                TrySetData(DA, outputs[i++].Param.Name, () => valid ? inViewport : null);
                TrySetData(DA, outputs[i++].Param.Name, () => inViewport.Name);
                TrySetData(DA, outputs[i++].Param.Name, () => inViewport.View);
                TrySetData(DA, outputs[i++].Param.Name, () => inViewport.DisplayMode);
                TrySetData(DA, outputs[i++].Param.Name, () => inViewport.ConstructionPlane);
            }
        }
    }
}
