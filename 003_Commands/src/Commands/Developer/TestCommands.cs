/*
 * Holds several hidden developer commands, each run on its own from the command line.
 * StretchDisplay stretches the active viewport's display mode on each axis through on-screen
 * sliders and buttons. It saves the slider positions and the largest stretch factor in application
 * settings so the next run starts from them. TestShowRadius shows the curvature radius of chosen
 * faces as text dots. The other commands set per-face material channels, or read, bake and copy
 * texture-mapping meshes and render-mesh texture coordinates on selected objects.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using static Rhino.PersistentSettings;
using RhinoAppSettings = Rhino.RhinoAppSettings;
using Rhino.Render;
using Rhino.UI;
using Color = System.Drawing.Color;
using Point = System.Drawing.Point;

namespace Commands.Commands.Developer
{
  #region TestStretchDisplayCommand

  [CommandStyle(Style.Hidden)]
  public class TestStretchDisplayCommand : Command
  {
    /// <summary>
    /// Keys for the application settings that keep the slider positions and the largest stretch
    /// factor between runs.
    /// </summary>
    const string _settingX = "StretchDisplay_XFactor";
    const string _settingY = "StretchDisplay_YFactor";
    const string _maxFactorSetting = "StretchDisplay_MaxFactor";
    const int _defaultMaxFactor = 100;
    /// <summary>
    /// Limits for the "Set Scale" prompt. Both ends count as valid input.
    /// </summary>
    const int _minFactor = 1;
    const int _maxFactor = 1001;
    private RhinoView _view;
    private RhinoViewport _viewport;
    private DisplayModeDescription _displayMode;
    private DisplayPipelineAttributes.ViewDisplayAttributes _va;
    private UserInterfaceSlider _horizontalSlider;
    private UserInterfaceSlider _verticalSlider;
    /// <summary>
    /// Base of the exponential slider mapping, read from settings on each run.
    /// </summary>
    int _maxStretch;
    private RhinoDoc _doc;

    public override string EnglishName => "StretchDisplay";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      _doc = doc;
      // Unhooks the view handler before anything else so that running the command again never adds
      // a second subscription.
      RhinoView.Modified -= OnViewModified;

      var x = RhinoAppSettings.GetInteger(_settingX, 0);
      var y = RhinoAppSettings.GetInteger(_settingY, 0);
      _maxStretch = RhinoAppSettings.GetInteger(_maxFactorSetting, _defaultMaxFactor);

      _view = _doc.Views.ActiveView;
      _viewport = _view.ActiveViewport;
      _displayMode = _viewport.DisplayMode;
      _va = _displayMode.DisplayAttributes.ViewSpecificAttributes;

      // A nonzero count means the controls from an earlier run were still on screen. This run then
      // acts as a toggle: it removes them, restores 1:1 scaling and ends with Cancel, and the
      // handler stays unhooked.
      if (_doc.ViewUserInterface.RemoveByGroupId(Id) != 0)
      {
        _va.HorizontalViewportScale = 1;
        _va.VerticalViewportScale = 1;
        DisplayModeDescription.UpdateDisplayMode(_displayMode);
        _doc.Views.Redraw();
        return Result.Cancel;
      }
      RhinoView.Modified += OnViewModified;

      // Both sliders span -100..100 and start from the saved integers, which default to 0, a scale
      // of 1. This one is drawn vertically and sits above the horizontal slider.
      _verticalSlider = new UserInterfaceSlider()
      {
        Location = new Point(10, 40),
        BoundToActiveView = true,
        DisplayValue = false,
        HorizontalAlignment = ControlHorizontalAlignment.Left,
        VerticalAlignment = ControlVerticalAlignment.Bottom,
        HorizontalOrientation = false,
        Range = new Interval(-100, 100),
        Value = y,
        DigitPrecision = 0
      };

      _horizontalSlider = new UserInterfaceSlider()
      {
        Location = new Point(10, 10),
        DisplayValue = false,
        BoundToActiveView = true,
        HorizontalAlignment = ControlHorizontalAlignment.Left,
        VerticalAlignment = ControlVerticalAlignment.Bottom,
        Range = new Interval(-100, 100),
        Value = x,
        DigitPrecision = 0
      };

      // Applies the restored slider values at once, so the view shows the saved stretch before any
      // slider moves.
      SetSettings();

      EventHandler SetValues = (s, e) =>
      {
        SetSettings();
      };

      // Zeroing both sliders gives MapScale 1 on both axes while the controls stay on screen.
      var _resetButton = new UserInterfaceButton()
      {
        BoundToActiveView = true,
        Text = "Reset",
        Location = new Point(180, 10),
        HorizontalAlignment = ControlHorizontalAlignment.Left,
        VerticalAlignment = ControlVerticalAlignment.Bottom,
      };
      _resetButton.Click += (s, e) =>
      {
        _horizontalSlider.Value = 0;
        _verticalSlider.Value = 0;
        SetSettings();
      };

      var _closeButton = new UserInterfaceButton()
      {
        BoundToActiveView = true,
        Text = "Close",
        Location = new Point(130, 10),
        HorizontalAlignment = ControlHorizontalAlignment.Left,
        VerticalAlignment = ControlVerticalAlignment.Bottom,
      };
      // Closing unhooks the view handler before removing the controls, so a later mode change no
      // longer stretches anything.
      _closeButton.Click += (s, e) =>
      {
        RhinoView.Modified -= OnViewModified;
        _doc.ViewUserInterface.RemoveByGroupId(Id);
        _doc.Views.Redraw();
        _va.HorizontalViewportScale = 1;
        _va.VerticalViewportScale = 1;
        DisplayModeDescription.UpdateDisplayMode(_displayMode);
        _doc.Views.Redraw();
      };

      var btnSetStretchFactor = new UserInterfaceButton()
      {
        BoundToActiveView = true,
        Text = $"Set Scale ({_maxStretch})",
        Location = new Point(231, 10),
        HorizontalAlignment = ControlHorizontalAlignment.Left,
        VerticalAlignment = ControlVerticalAlignment.Bottom,
      };
      // Closure flag that ignores further clicks while the integer prompt below is still waiting
      // for input.
      bool SetStretchButtonPressed = false;
      btnSetStretchFactor.Click += (s, e) =>
      {
        if (SetStretchButtonPressed) return;

        SetStretchButtonPressed = true;
        var getNumber = new GetInteger();
        getNumber.AcceptNothing(true);
        getNumber.SetCommandPrompt("Set maximum stretch factor");
        getNumber.SetDefaultNumber(_maxStretch);
        getNumber.SetLowerLimit(_minFactor, true);
        getNumber.SetUpperLimit(_maxFactor, true);
        var gr = getNumber.Get();

        if (gr == GetResult.Number)
        {
          var maxStretch = getNumber.Number();

          // Rescales the slider so the visible stretch stays the same under the new maximum. The
          // code solves oldMax^(v/100) = newMax^(v'/100), which gives v' =
          // v·ln(oldMax)/ln(newMax). Example: max 100 and slider 50 give scale 10. With a new max
          // of 1000, v' = 50·2/3 ≈ 33.3, and 1000^0.333 ≈ 10.
          var xVal = _horizontalSlider.Value * Math.Log(_maxStretch) / Math.Log(maxStretch);
          // Clamps to the slider range, since a smaller new maximum can push the value past ±100.
          xVal = xVal > 100 ? 100 : xVal;
          xVal = xVal < -100 ? -100 : xVal;

          var yVal = _verticalSlider.Value * Math.Log(_maxStretch) / Math.Log(maxStretch);
          yVal = yVal > 100 ? 100 : yVal;
          yVal = yVal < -100 ? -100 : yVal;

          _horizontalSlider.Value = xVal;
          _verticalSlider.Value = yVal;
          RhinoAppSettings.SetInteger(_maxFactorSetting, maxStretch);
          _maxStretch = maxStretch;
          btnSetStretchFactor.Text = $"Set Scale ({_maxStretch})";
          SetSettings();

          SetStretchButtonPressed = false;
        }

        if (gr == GetResult.Cancel || gr == GetResult.Nothing)
        {
          SetStretchButtonPressed = false;
          return;
        }
      };

      // Every control joins the group keyed by this command's Id, which is what lets a single
      // RemoveByGroupId call clear them all in the toggle and Close paths.
      doc.ViewUserInterface.Add(_horizontalSlider, Id);
      doc.ViewUserInterface.Add(_verticalSlider, Id);
      doc.ViewUserInterface.Add(_resetButton, Id);
      doc.ViewUserInterface.Add(_closeButton, Id);
      doc.ViewUserInterface.Add(btnSetStretchFactor, Id);

      // Hooked after the controls are added, so setting the initial Value above doesn't run
      // SetSettings through the event.
      _horizontalSlider.ValueChanged += SetValues;
      _verticalSlider.ValueChanged += SetValues;
      return Result.Success;
    }

    /// <summary>
    /// Keeps the stretch with the display mode when the user switches modes. The old mode is set
    /// back to scale 1, then the cached view, viewport, mode and attributes are reloaded from the
    /// active view, and the current slider scales are applied to the new mode.
    /// </summary>
    private void OnViewModified(object sender, ViewEventArgs e)
    {
      // Display mode has changed
      if (e.View.ActiveViewport.DisplayMode.Id == _displayMode.Id)
        return;

      _displayMode.DisplayAttributes.ViewSpecificAttributes.HorizontalViewportScale = 1;
      _displayMode.DisplayAttributes.ViewSpecificAttributes.VerticalViewportScale = 1;
      DisplayModeDescription.UpdateDisplayMode(_displayMode);

      // Reads the document's active view rather than e.View, so later SetSettings calls write to
      // whatever view is active now.
      _view = _doc.Views.ActiveView;
      _viewport = _view.ActiveViewport;
      _displayMode = _viewport.DisplayMode;
      _va = _displayMode.DisplayAttributes.ViewSpecificAttributes;

      _displayMode.DisplayAttributes.ViewSpecificAttributes.HorizontalViewportScale = MapScale(_horizontalSlider.Value);
      _displayMode.DisplayAttributes.ViewSpecificAttributes.VerticalViewportScale = MapScale(_verticalSlider.Value);
      DisplayModeDescription.UpdateDisplayMode(_displayMode);

      _doc.Views.Redraw();
    }

    /// <summary>
    /// Turns a slider position into a scale factor exponentially, so equal slider steps multiply
    /// the stretch by equal amounts. With max 100: -100 gives 0.01, 0 gives 1, 50 gives 10 and 100
    /// gives 100.
    /// </summary>
    double MapScale(double x)
    {
      return Math.Pow(_maxStretch, x / 100);
    }

    /// <summary>
    /// Applies both axis scales to the cached attributes, pushes the mode update, saves the slider
    /// positions and redraws. Saving casts to int, so a rescaled value such as 33.3 is stored as
    /// 33.
    /// </summary>
    private void SetSettings()
    {
      _va.HorizontalViewportScale = MapScale(_horizontalSlider.Value);
      _va.VerticalViewportScale = MapScale(_verticalSlider.Value);
      DisplayModeDescription.UpdateDisplayMode(_displayMode);

      RhinoAppSettings.SetInteger(_settingX, (int)_horizontalSlider.Value);
      RhinoAppSettings.SetInteger(_settingY, (int)_verticalSlider.Value);

      _doc.Views.Redraw();
    }
  }
  #endregion
  
  #region TestRadiusCommand

  [CommandStyle(Style.Hidden)]
  public class TestShowRadiusCommand : Command
  {
    public override string EnglishName => "TestShowRadius";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      go.SetCommandPrompt("Select surface or polysurface to measure radius");
      go.GeometryFilter = ObjectType.Surface | ObjectType.Brep;
      go.SubObjectSelect = true;
      // Needs at least one object and has no upper limit. With SubObjectSelect on, a pick can be a
      // single face as well as a whole object.
      go.GetMultiple(1, 0);
      // Clears the selection highlight so the radius dots are not hidden by selected objects.
      doc.Objects.UnselectAll();

      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      var faces = new List<BrepFace>();
      foreach (var objRef in go.Objects())
      {
        // A face sub-pick contributes only that face. A whole-object pick falls through and adds
        // every face of its brep.
        var face = objRef.Face();
        if (face is not null)
        {
          faces.Add(face);
          continue;
        }

        var brep = objRef.Brep();
        if (brep is null) continue;

        foreach (var brepFace in brep.Faces)
          faces.Add(brepFace);
      }

      if (faces.Count == 0)
        return Result.Failure;

      var precision = doc.ModelDistanceDisplayPrecision;
      var conduit = new RadiusDisplayConduit(faces, precision)
      {
        Enabled = true
      };

      doc.Views.Redraw();

      // Blocks in the prompt so the conduit stays on until the user presses Enter or cancels.
      // Either way it is then turned off and the view is redrawn without dots.
      var gs = new GetString();
      gs.SetCommandPrompt("Radius dots displayed. Press Enter to exit");
      gs.AcceptNothing(true);
      gs.Get();

      conduit.Enabled = false;
      doc.Views.Redraw();

      return Result.Success;
    }

    /// <summary>
    /// Computes each label and position once in the constructor, so drawing only walks the cached
    /// list.
    /// </summary>
    private class RadiusDisplayConduit : DisplayConduit
    {
      private readonly List<(Point3d Point, string Label)> _dots = new();

      public RadiusDisplayConduit(List<BrepFace> faces, int precision)
      {
        // Builds a .NET fixed-point format from the model's display precision. Precision 3 gives
        // "F3", which shows 12.3456 as "12.346".
        var format = "F" + precision;

        foreach (var face in faces)
        {
          var surface = (Surface)face;

          // Get surface centroid
          var surfMassProps = AreaMassProperties.Compute(surface);
          // The area centroid of a curved face usually lies off the surface, so it is projected
          // onto the surface next to find where the curvature is sampled.
          var centroid = surfMassProps.Centroid;

          // Find closest point on surface (projects centroid onto surface)
          surface.ToNurbsSurface().ClosestPoint(centroid, out var u, out var v);

          var point = surface.PointAt(u, v);

          var curvature = surface.CurvatureAt(u, v);

          string label;
          if (curvature != null)
          {
            // Takes the osculating circle for the first principal curvature direction. An invalid
            // circle or a radius of 1e10 or more is labelled "flat".
            var circle = curvature.OsculatingCircle(0);
            label = circle.IsValid && circle.Radius < 1e10 ? circle.Radius.ToString(format) : "flat";
          }
          else
          {
            label = "flat";
          }

          _dots.Add((point, label));
        }
      }

      protected override void DrawForeground(DrawEventArgs e)
      {
        foreach (var (point, label) in _dots)
          e.Display.DrawDot(point, label);
      }
    }
  }
  #endregion

  #region TestRHCBrepFaceMaterialCommand

  [CommandStyle(Style.Hidden)]
  public class TestRHCBrepFaceMaterialCommand : Command
  {
    public TestRHCBrepFaceMaterialCommand()
    {
      // Keeps the most recently built instance in the static Instance property.
      Instance = this;
    }
    public static TestRHCBrepFaceMaterialCommand Instance { get; private set; }

    public override string EnglishName => "TestRHCBrepFaceMaterial";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ObjRef rc = null;
      using (var go = new GetObject())
      {
        go.SetCommandPrompt("Select brep object to set face materials to");
        go.GeometryFilter = ObjectType.Brep;
        if (go.Get() != GetResult.Object)
          return go.CommandResult();
        rc = go.Object(0);
      }
      var obj = doc.Objects.FindId(rc.ObjectId);
      var brep_obj = obj as BrepObject;
      if(brep_obj != null)
      {
        // Makes a PBR render material and adds it to the document's render materials. Its
        // converted Material is also added to the material table, which gives the index used to
        // look up its Id below.
        var purple_material = Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.PhysicallyBasedMaterialType, doc) as Rhino.Render.RenderMaterial;
        purple_material.Fields.Set(Rhino.Render.ParameterNames.PhysicallyBased.BaseColor, Rhino.Display.Color4f.FromArgb(255f, 0f, 255f, 0f));
        purple_material.Name = "Green PBR material";
        doc.RenderMaterials.Add(purple_material);
        var purple_mat = purple_material.ToMaterial(Rhino.Render.RenderTexture.TextureGeneration.Disallow);
        var purple_index = doc.Materials.Add(purple_mat);

        var green_material = Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.PhysicallyBasedMaterialType, doc) as Rhino.Render.RenderMaterial;
        green_material.Fields.Set(Rhino.Render.ParameterNames.PhysicallyBased.BaseColor, Rhino.Display.Color4f.FromArgb(255f, 255f, 0f, 255f));
        green_material.Name = "Magenta PBR material";
        doc.RenderMaterials.Add(green_material);
        var green_mat = green_material.ToMaterial(Rhino.Render.RenderTexture.TextureGeneration.Disallow);
        // Gets a channel index on the second material that points at the first material's Id.
        // Faces set to this index show the first material.
        var material_channel_index = green_mat.MaterialChannelIndexFromId(doc.Materials[purple_index].Id, true);

        // set a render material so we can see the separate materials in the Rendered display mode
        brep_obj.Attributes.RenderMaterial = green_material;

        var brep = brep_obj.BrepGeometry;
        // Alternates faces: even indices (0, 2, 4, …) use the channel, and odd ones have it
        // cleared so they show the object's own render material.
        for (int i = 0; i < brep.Faces.Count; i++)
        {
          if(i % 2 == 0)
          {
            brep.Faces[i].MaterialChannelIndex = material_channel_index;
          }
          else
          {
            brep.Faces[i].ClearMaterialChannelIndex();
          }
        }
        // Writes the edited attributes and face channel indices back to the document object.
        brep_obj.CommitChanges();
      }

      return Result.Success;
    }
  }

  #endregion

  #region TestRHCTryGetMappingMeshCommand

  [CommandStyle(Style.Hidden)]
  public class TestRHCTryGetMappingMeshCommand : Command
  {
    public TestRHCTryGetMappingMeshCommand()
    {
      Instance = this;
    }
    public static TestRHCTryGetMappingMeshCommand Instance { get; private set; }

    public override string EnglishName => "TestRHCTryGetMappingMesh";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ObjRef rc = null;
      OptionInteger oi = new OptionInteger(1);
      using (var go = new GetObject())
      {
        go.SetCommandPrompt("Select object to get custom mapping mesh from");
        go.GeometryFilter = ObjectType.Brep | ObjectType.Mesh | ObjectType.Extrusion;
        go.AddOptionInteger("Channel", ref oi);
        // Starts at Option so the loop runs at least once. Each change of the Channel option
        // returns Option and shows the prompt again, until an object is picked or the user
        // cancels.
        GetResult res = GetResult.Option;
        while (res == GetResult.Option)
        {
          res = go.Get();
        }
        if (res != GetResult.Object)
          return go.CommandResult();
        rc = go.Object(0);
      }
      // Channel number as chosen in the option, 1 unless the user changed it.
      int mapping_channel_id = oi.CurrentValue;
      var obj = doc.Objects.FindId(rc.ObjectId);
      if(obj != null)
      {
        // Null means no mapping on that channel. A mapping that exists may still have no custom
        // mesh, which is reported separately. If a mesh is found, it is added to the document as a
        // new object.
        var tm = obj.GetTextureMapping(mapping_channel_id);
        if(tm != null)
        {
          if (tm.TryGetMappingMesh(out var mesh))
            doc.Objects.AddMesh(mesh);
          else
            RhinoApp.WriteLine("There is no custom mapping mesh on texture mapping channel {0}", mapping_channel_id);
        }
        else
        {
          RhinoApp.WriteLine("Object does not have mapping channel {0}", mapping_channel_id);
        }
      }

      return Result.Success;
    }
  }

  #endregion

  #region TestRenderMeshMappingCommand

  [CommandStyle(Style.Hidden)]
  public class TestRenderMeshMappingCommand : Command
  {
    public TestRenderMeshMappingCommand()
    {
      Instance = this;
    }
    public static TestRenderMeshMappingCommand Instance { get; private set; }

    public override string EnglishName => "TestRenderMeshMapping";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ObjRef[] rc = null;
      OptionInteger oi = new OptionInteger(1);
      OptionToggle ot = new OptionToggle(false, "No", "Yes");
      using (var go = new GetObject())
      {
        go.SetCommandPrompt("Select objects");
        go.GeometryFilter = ObjectType.Brep | ObjectType.Mesh | ObjectType.Extrusion;
        go.AddOptionInteger("Channel", ref oi);
        go.AddOptionToggle("Unweld", ref ot);
        GetResult res = GetResult.Option;
        while (res == GetResult.Option)
        {
          // Both limits are 0, so any number of objects may be picked before Enter ends the
          // selection.
          res = go.GetMultiple(0, 0);
        }
        if (res != GetResult.Object)
          return go.CommandResult();
        rc = go.Objects();
      }
      int mapping_channel_id = oi.CurrentValue;
      foreach (var item in rc)
      {
        var obj = doc.Objects.FindId(item.ObjectId);
        if (obj != null)
        {
          Transform xform;
          // Also returns the object's mapping transform. It is applied when coordinates are
          // computed below, and the custom mapping is then stored with Identity so the transform
          // isn't applied a second time. Objects with no mapping on the channel are skipped
          // without a message.
          var tm = obj.GetTextureMapping(mapping_channel_id, out xform);
          if (tm != null)
          {
            // get render meshes...
            var meshes = obj.GetMeshes(MeshType.Render);
            // make one mesh out of them all
            var mesh = new Mesh();
            foreach (var m in meshes)
              mesh.Append(m);
            // ensure one vertex per corner if "Unweld" option is toggled
            if (ot.CurrentValue)
              mesh.Unweld(0.0, false);

            // set the texture coordinates on the render mesh
            mesh.SetTextureCoordinates(tm, xform, false);

            // create a custom render mapping that holds the mesh
            var custom_tm = TextureMapping.CreateCustomMeshMapping(mesh);

            // give object a custom mapping
            obj.SetTextureMapping(mapping_channel_id, custom_tm, Transform.Identity);
          }
        }
      }

      return Result.Success;
    }
  }

  #endregion

  #region TestRHCSetTextureCoordinatesCommand

  [CommandStyle(Style.Hidden)]
  public class TestRHCSetRenderMeshTCsCommand : Command
  {
    public TestRHCSetRenderMeshTCsCommand()
    {
      Instance = this;
    }
    public static TestRHCSetRenderMeshTCsCommand Instance { get; private set; }

    public override string EnglishName => "TestRHCSetRenderMeshTCs";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ObjRef[] rc = null;
      OptionInteger oi = new OptionInteger(1);
      // SetTextureCoordinates and Lazy both start as Yes. Lazy is passed as the last argument of
      // SetTextureCoordinates.
      OptionToggle ot = new OptionToggle(true, "No", "Yes");
      OptionToggle ot2 = new OptionToggle(true, "No", "Yes");
      using (var go = new GetObject())
      {
        go.SetCommandPrompt("Select objects");
        go.GeometryFilter = ObjectType.Brep | ObjectType.Mesh | ObjectType.Extrusion;
        go.AddOptionInteger("Channel", ref oi);
        go.AddOptionToggle("SetTextureCoordinates", ref ot);
        go.AddOptionToggle("Lazy", ref ot2);
        GetResult res = GetResult.Option;
        while (res == GetResult.Option)
        {
          res = go.GetMultiple(0, 0);
        }
        if (res != GetResult.Object)
          return go.CommandResult();
        rc = go.Objects();
      }
      int mapping_channel_id = oi.CurrentValue;
      foreach (var item in rc)
      {
        var obj = doc.Objects.FindId(item.ObjectId);
        if (obj != null)
        {
          var meshes = obj.GetMeshes(MeshType.Render);
          if (meshes != null)
          {
            // Coordinates are computed only when the option is on and the object has a mapping on
            // the chosen channel. In every other case the render meshes are still copied
            // unchanged.
            if(ot.CurrentValue)
            {
              Transform xform;
              var tm = obj.GetTextureMapping(mapping_channel_id, out xform);
              if (tm != null)
              {
                foreach (var m in meshes)
                  m.SetTextureCoordinates(tm, xform, ot2.CurrentValue);
              }
            }

            // Adds each render mesh as its own document object, so an object with several render
            // meshes gives several new mesh objects.
            foreach (var m in meshes)
              doc.Objects.AddMesh(m);
          }
        }
      }

      return Result.Success;
    }
  }

  #endregion
}
