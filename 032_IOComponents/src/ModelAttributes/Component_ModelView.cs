/*
 * Builds or edits a Rhino model view from optional camera inputs and reports the properties of the
 * resulting view. SolveInstance starts from the incoming view's ViewportInfo, or from a default
 * perspective frustum scaled to the active document's units. It then applies the projection, the
 * camera plane and the frustum extents in that order, each only when that input is supplied.
 * Values that are not supplied are read back from the viewport, so the outputs describe the final
 * ViewportInfo. Inputs and outputs are matched by position through their names, so reordering
 * either array changes which values are read and written.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using System;
using System.Drawing;

namespace IOComponents.ModelAttributes
{
  public class Component_ModelView : ZuiComponent
  {
    /// <summary>
    /// SolveInstance reads these by index in declaration order. Every input is optional, so any
    /// subset of them may be wired.
    /// </summary>
    private static readonly ParamDefinition[] inputs = new ParamDefinition[8]
    {
      new ParamDefinition(new Param_ModelView { Name = "View", NickName = "V", Description = "The model view", Optional = true }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String { Name = "Title", NickName = "T", Description = "The title of the named view", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Perspective", NickName = "P", Description = "Determines whether the viewing projection is perspective (true) or parallel (false).", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Plane { Name = "Location", NickName = "L", Description = "The camera location", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Target", NickName = "T", Description = "The target distance from the camera location", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Interval(){ Name = "X Extents", NickName = "X", Description = "Viewport frame width", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Interval(){ Name = "Y Extents", NickName = "Y", Description = "Viewport frame height", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Interval(){ Name = "Z Extents", NickName = "Z", Description = "Viewport frame depth.", Optional = true }, ParamRelevance.Secondary)
    };
    
    /// <summary>
    /// Mirrors the input list slot for slot, and SolveInstance writes the outputs by index in the
    /// same order.
    /// </summary>
    private static readonly ParamDefinition[] outputs = new ParamDefinition[8]
    {
      new ParamDefinition(new Param_ModelView { Name = "View", NickName = "V", Description = "The model view" }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String { Name = "Title", NickName = "T", Description = "The title of the named view" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Perspective", NickName = "P", Description = "Determines whether the viewing projection is perspective (true) or parallel (false)." }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Plane { Name = "Location", NickName = "L", Description = "The camera location", Hidden = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number { Name = "Target", NickName = "T", Description = "The target distance from the camera location" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Interval(){ Name = "X Extents", NickName = "X", Description = "Viewport frame width" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Interval(){ Name = "Y Extents", NickName = "Y", Description = "Viewport frame height" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Interval(){ Name = "Z Extents", NickName = "Z", Description = "Viewport frame depth." }, ParamRelevance.Secondary)
    };

    public override GH_Exposure Exposure => GH_Exposure.primary;

    public override System.Guid ComponentGuid => new System.Guid("{17f44ecd-76b0-4074-87f0-d96aa62a13ac}");

    protected override Bitmap Icon => UIUtility.LoadSVG("ViewportFrameAttributes");

    public Component_ModelView()
      : base("Model View", "View", "Model View", ModuleOptions.ComponentsCategory, ModuleOptions.ViewportsSubcategory)
    {
    }


    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// Gives the fallback camera when no view is supplied: a perspective frustum 36 wide and 24
    /// high, with near 50 and far 5000 in millimetres, converted to the model units. For a document
    /// in meters the scale is 0.001, which gives x -0.018..0.018, y -0.012..0.012 and depth
    /// 0.05..5. Without an active document the millimetre numbers are used unchanged.
    /// </summary>
    static ViewportInfo DefaultViewportInfo()
    {
      var unitScale = 1.0;
      var rhinoDoc = Grasshopper.Instances.ActiveRhinoDoc;
      if (rhinoDoc != null)
        unitScale = RhinoMath.UnitScale(UnitSystem.Millimeters, rhinoDoc.ModelUnitSystem);
      
      var result = new ViewportInfo{ IsPerspectiveProjection = true };
      result.SetFrustum(-18 * unitScale, 18 * unitScale, -12 * unitScale, 12 * unitScale, 50 * unitScale, 5000 * unitScale);
      return result;
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var i = 0;
      // The binding input is read first, and if TryGetData reports failure the solve ends before
      // any output is set. A null view is replaced by the default viewport below.
      if (!TryGetData(DA, inputs[i++].Param.Name, out GH_ModelView view))
        return;
      TryGetData(DA, inputs[i++].Param.Name, out string title);
      TryGetData(DA, inputs[i++].Param.Name, out bool? perspective);
      TryGetData(DA, inputs[i++].Param.Name, out Plane? camLocation);
      TryGetData(DA, inputs[i++].Param.Name, out double? camTarget);
      TryGetData(DA, inputs[i++].Param.Name, out Interval? xExtents);
      TryGetData(DA, inputs[i++].Param.Name, out Interval? yExtents);
      TryGetData(DA, inputs[i++].Param.Name, out Interval? zExtents);

      var viewportInfo = view?.ToViewportInfo() ?? DefaultViewportInfo();
      
      // The target distance comes from the input or from the current viewport. It is then clamped
      // to a tiny positive value, so the projection change and the camera direction are never
      // built from a zero or negative distance.
      camTarget = camTarget ?? viewportInfo.TargetDistance(true);
      camTarget = Math.Max(camTarget.Value, 2.220446049250313E-16);

      // The projection is changed only when the requested kind differs from the current one, so a
      // matching setting leaves the viewport untouched.
      if (perspective.HasValue && viewportInfo.IsPerspectiveProjection != perspective.Value)
      {
        if (perspective.Value)
          viewportInfo.ChangeToPerspectiveProjection(camTarget.Value, true, 50);
        else
          viewportInfo.ChangeToParallelProjection(true);
      }
      
      if (camLocation.HasValue)
      {
        // The camera looks along the plane's negative Z axis, scaled by the target distance, and
        // the plane's Y axis becomes the up vector.
        var cameraDirection = camLocation.Value.ZAxis * -camTarget.Value;
        var cameraUp = camLocation.Value.YAxis;
        viewportInfo.SetCameraLocation(camLocation.Value.Origin);
        viewportInfo.SetCameraDirection(cameraDirection);
        viewportInfo.SetCameraUp(cameraUp);
        // The direction is unitized after it is handed to the viewport, so the target point lands
        // exactly camTarget units ahead. For example, camTarget 10 at the origin facing -Z gives a
        // target of (0,0,-10).
        cameraDirection.Unitize();
        viewportInfo.TargetPoint = viewportInfo.CameraLocation + cameraDirection * camTarget.Value;
      }

      // Missing extents default to the current frustum, so supplying only X keeps the existing Y
      // extents and depth.
      xExtents = xExtents ?? new Interval(viewportInfo.FrustumLeft, viewportInfo.FrustumRight);
      yExtents = yExtents ?? new Interval(viewportInfo.FrustumBottom, viewportInfo.FrustumTop);
      zExtents = zExtents ?? new Interval(viewportInfo.FrustumNear, viewportInfo.FrustumFar);

      // Before the frustum is set, the near distance is raised to the viewport's minimum
      // perspective near distance, or to 1E-09 for a parallel projection. When SetFrustum
      // succeeds, the screen port height is recomputed from its width and the new aspect: a width
      // of 1000 with an aspect of 1.5 gives a height of 667.
      if (viewportInfo.SetFrustum(xExtents.Value.Min, xExtents.Value.Max, yExtents.Value.Min, yExtents.Value.Max,
        Math.Max(zExtents.Value.Min, viewportInfo.IsPerspectiveProjection ? viewportInfo.PerspectiveMinNearDist : 1E-09), zExtents.Value.Max))
        viewportInfo.ScreenPort = new Rectangle(0, 0, viewportInfo.ScreenPort.Width, (int)Math.Round(viewportInfo.ScreenPort.Width / viewportInfo.FrustumAspect));

      // The Title input wins. Otherwise the incoming view's title is kept, and the title is null
      // when neither exists.
      var result = new GH_ModelView(viewportInfo, title ?? view?.Title);

      var i1 = 0;
      // Every value is read from the final viewportInfo, so each output reflects all the changes
      // made above.
      TrySetData(DA, outputs[i1++].Param.Name, () => result);
      TrySetData(DA, outputs[i1++].Param.Name, () => result.Title);
      TrySetData(DA, outputs[i1++].Param.Name, () => viewportInfo.IsPerspectiveProjection);
      // Rebuilt from the camera location and the camera X and Y axes, so the plane's Z axis points
      // back toward the viewer, which is the same convention the Location input uses.
      TrySetData(DA, outputs[i1++].Param.Name, () => new Plane(viewportInfo.CameraLocation, viewportInfo.CameraX, viewportInfo.CameraY));
      TrySetData(DA, outputs[i1++].Param.Name, () => viewportInfo.TargetDistance(true));
      TrySetData(DA, outputs[i1++].Param.Name, () => new Interval(viewportInfo.FrustumLeft, viewportInfo.FrustumRight));
      TrySetData(DA, outputs[i1++].Param.Name, () => new Interval(viewportInfo.FrustumBottom, viewportInfo.FrustumTop));
      TrySetData(DA, outputs[i1++].Param.Name, () => new Interval(viewportInfo.FrustumNear, viewportInfo.FrustumFar));
    }
  }
}
