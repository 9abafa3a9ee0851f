/*
 * Builds a section drawing from one chosen clipping plane and copies its pieces into the document
 * as tagged objects. The user picks the plane and edits options in a loop, and the options are
 * then committed to the instance fields. Objects are gathered into ClippingDrawingInputs and
 * passed to ClippingDrawing.Create, optionally on a worker thread. Every output curve, point,
 * surface, hatch and annotation is duplicated, transformed and added with attributes from
 * AttributesFor. The command then reads the stamped tags back and checks that ComputeAttributes
 * reproduces the styling. Finally it prints timings and counts.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestClippingDrawingSDKCommonCommand : Command
  {
    /// <summary>
    /// These live on the command instance and seed the option prompts, so the values committed in
    /// one run become the defaults of the next run on that instance.
    /// </summary>
    readonly ClippingDrawingParameters m_params = new ClippingDrawingParameters();
    bool m_inPlace;
    bool m_workerThread;

    public override string EnglishName => "TestClippingDrawingSDKCommon";

    /// <summary>
    /// Index order must match the numeric values of ClippingDrawingProjection and
    /// ClippingDrawingAttributesSource, because the chosen list index is cast straight to the enum.
    /// </summary>
    static readonly string[] ProjectionValues = { "Parallel", "Perspective", "Reflected", "ParallelAndReflected" };
    static readonly string[] SourceValues = { "FromInputObjects", "FromOutputLayers", "FromSourceLayers" };

    // Layers follow TestSDKCommon \ <plane> \ <role>; hidden and silhouette roles
    // get a grey layer colour.
    static int LayerFor(RhinoDoc doc, string planeName, string role, List<int> made)
    {
      // A null or empty role goes under "Unclassified". For plane "Front", the loop looks up
      // "TestSDKCommon", then that path joined with "Front", then with the role. Any level that is
      // missing is created under the previous level's id.
      var path = new[] { "TestSDKCommon", planeName, string.IsNullOrEmpty(role) ? "Unclassified" : role };
      var parentId = Guid.Empty;
      int layerIndex = -1;
      string fullPath = null;
      for (int i = 0; i < path.Length; i++)
      {
        fullPath = i == 0 ? path[0] : fullPath + ModelComponent.NamePathSeparator + path[i];
        layerIndex = doc.Layers.FindByFullPath(fullPath, -1);
        if (layerIndex < 0)
        {
          var layer = new Layer { Name = path[i], ParentLayerId = parentId };
          // The colour check uses the raw role, so a null role gets the default colour even though
          // its layer is named "Unclassified".
          var r = role ?? "";
          if (i == 2)
          {
            // Only a newly created leaf layer is greyed, and Contains is case-sensitive. A layer
            // that already exists keeps its colour.
            if (r.Contains("Hidden") || r.Contains("Silhouette"))
              layer.Color = Color.FromArgb(120, 120, 120);
          }
          layerIndex = doc.Layers.Add(layer);
          if (layerIndex >= 0)
            made.Add(layerIndex);
        }
        // If any level fails to add, -1 is returned and the layers already created stay in the
        // document and in made.
        if (layerIndex < 0)
          return -1;
        // This is the parent id for the next level. After the last pass, layerIndex is the leaf
        // layer.
        parentId = doc.Layers[layerIndex].Id;
      }
      return layerIndex;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Pick the clipping plane.
      var gp = new GetObject();
      gp.SetCommandPrompt("Select clipping plane");
      gp.GeometryFilter = ObjectType.AnyObject;
      // The geometry filter accepts anything, so this predicate alone restricts the pick to
      // clipping plane objects.
      gp.SetCustomGeometryFilter((obj, geometry, ci) => obj is ClippingPlaneObject);
      gp.EnablePreSelect(true, true);
      if (gp.Get() != GetResult.Object)
        return Result.Cancel;
      var cp = gp.Object(0).Object() as ClippingPlaneObject;
      if (cp == null)
        return Result.Failure;

      // All options are plain enums and bools, hence directly settable.
      int projectionIndex = (int)m_params.Projection;
      var background = new OptionToggle(m_params.Background, "Off", "On");
      var hidden = new OptionToggle(m_params.HiddenCurves, "Off", "On");
      var tangent = new OptionToggle(m_params.TangentCurves, "Off", "On");
      var silhouette = new OptionToggle(m_params.Silhouettes, "Off", "On");
      var hatches = new OptionToggle(m_params.SectionHatches, "Off", "On");
      var surfaces = new OptionToggle(m_params.SectionSurfaces, "Off", "On");
      var annotations = new OptionToggle(m_params.Annotations, "Off", "On");
      int sourceIndex = (int)m_params.AttributesSource;
      var inPlace = new OptionToggle(m_inPlace, "No", "Yes");
      var worker = new OptionToggle(m_workerThread, "No", "Yes");

      var go = new GetOption();
      go.SetCommandPrompt("Drawing options. Press Enter when done");
      go.AcceptNothing(true);
      while (true)
      {
        // Options are rebuilt on every pass so the list options show the index just chosen.
        go.ClearCommandOptions();
        go.AddOptionToggle("Background", ref background);
        go.AddOptionList("Projection", ProjectionValues, projectionIndex);
        go.AddOptionToggle("Hidden", ref hidden);
        go.AddOptionToggle("Tangents", ref tangent);
        go.AddOptionToggle("Silhouettes", ref silhouette);
        go.AddOptionToggle("Hatches", ref hatches);
        go.AddOptionToggle("Surfaces", ref surfaces);
        go.AddOptionToggle("Annotations", ref annotations);
        go.AddOptionList("Properties", SourceValues, sourceIndex);
        go.AddOptionToggle("InPlace", ref inPlace);
        go.AddOptionToggle("WorkerThread", ref worker);

        var res = go.Get();
        if (res == GetResult.Option)
        {
          var option = go.Option();
          if (option != null)
          {
            // Toggles update themselves through their ref, so only the two list options need
            // handling here.
            if (option.EnglishName == "Projection")
              projectionIndex = option.CurrentListOptionIndex;
            else if (option.EnglishName == "Properties")
              sourceIndex = option.CurrentListOptionIndex;
          }
          continue;
        }
        // Any result other than Enter cancels before the commit below, so the stored options stay
        // unchanged.
        if (res != GetResult.Nothing)
          return Result.Cancel;
        break;
      }

      // Commit the toggles before creating.
      m_params.Background = background.CurrentValue;
      m_params.Projection = (ClippingDrawingProjection)projectionIndex;
      m_params.HiddenCurves = hidden.CurrentValue;
      m_params.TangentCurves = tangent.CurrentValue;
      m_params.Silhouettes = silhouette.CurrentValue;
      m_params.SectionHatches = hatches.CurrentValue;
      m_params.SectionSurfaces = surfaces.CurrentValue;
      m_params.Annotations = annotations.CurrentValue;
      m_params.AttributesSource = (ClippingDrawingAttributesSource)sourceIndex;
      m_inPlace = inPlace.CurrentValue;
      m_workerThread = worker.CurrentValue;

      // Gather the objects to clip, leaving out the selected clipping plane itself.
      var settings = new ObjectEnumeratorSettings
      {
        NormalObjects = true,
        LockedObjects = true,
        HiddenObjects = true,
        ActiveObjects = true,
        ReferenceObjects = true,
        IncludeLights = false,
        IncludeGrips = false
      };
      // Hidden, locked and reference objects are included. Lights, grips and the plane itself are
      // excluded.
      var objects = doc.Objects.GetObjectList(settings).Where(o => o.Id != cp.Id).ToList();

      using (var inputs = new ClippingDrawingInputs())
      {
        var stopwatch = Stopwatch.StartNew();
        int count = inputs.AddFromDocument(doc, cp.Id, objects);
        double inputMs = stopwatch.Elapsed.TotalMilliseconds;

        // A count of 0 means no object participates with this plane, and the command ends with
        // Result.Nothing, not Failure.
        if (count < 1)
        {
          RhinoApp.WriteLine("TestClippingDrawingSDKCommon: no objects participate with this clipping plane.");
          return Result.Nothing;
        }

        double tol = doc.ModelAbsoluteTolerance;
        var clippingPlane = cp.ClippingPlaneGeometry;
        var cpStyle = cp.Attributes.ComputedSectionStyle(doc, null, false, Guid.Empty);

        stopwatch.Restart();
        ClippingDrawing drawing;
        if (m_workerThread)
        {
          // Wait blocks the command thread until Create finishes, so the timing covers the same
          // work on either path. An exception inside the task surfaces from Wait as an
          // AggregateException.
          var task = Task.Run(() => ClippingDrawing.Create(
            inputs, clippingPlane, cpStyle, m_params,
            tol, doc.ModelAngleToleranceRadians, doc.ModelUnitSystem,
            null, CancellationToken.None));
          task.Wait();
          drawing = task.Result;
        }
        else
        {
          drawing = ClippingDrawing.Create(
            inputs, clippingPlane, cpStyle, m_params,
            tol, doc.ModelAngleToleranceRadians, doc.ModelUnitSystem);
        }
        double createMs = stopwatch.Elapsed.TotalMilliseconds;

        if (drawing == null)
        {
          RhinoApp.WriteLine("TestClippingDrawingSDKCommon: Create failed.");
          return Result.Failure;
        }

        // The using block disposes the drawing on every exit, including the cancel at the
        // placement prompt.
        using (drawing)
        {
          // In place, the drawing keeps its section coordinates. Otherwise it is
          // moved to a picked point.
          var xform = Transform.Identity;
          if (!m_inPlace)
          {
            var getPoint = new GetPoint();
            getPoint.SetCommandPrompt("Placement point");
            if (getPoint.Get() != GetResult.Point)
              return Result.Cancel;
            // The rightmost transform applies first. SectionToDrawingXform maps the section, then
            // the translation shifts it by the picked point's vector. A pick at (10,5,0) moves
            // everything 10 in x and 5 in y.
            xform = Transform.Translation(getPoint.Point() - Point3d.Origin)
              * drawing.SectionToDrawingXform();
          }

          string planeName = string.IsNullOrEmpty(cp.Attributes.Name) ? "ClippingPlane" : cp.Attributes.Name;
          // With FromSourceLayers, the layer from the duplicated attributes is kept and no
          // TestSDKCommon layers are made.
          bool sourceLayers = m_params.AttributesSource == ClippingDrawingAttributesSource.FromSourceLayers;
          var layersMade = new List<int>();
          var added = new List<Guid>();
          var counts = new Dictionary<string, int>();
          // The order list records each role as it is first seen, so the report lists roles in
          // that order rather than the dictionary's order.
          var order = new List<string>();

          // Map an item to the attributes it is added with: a copy of its own
          // attributes, on a generated layer unless source layers are kept,
          // stamped with its tag and counted per role.
          ObjectAttributes AttributesFor(ObjectAttributes attributes, int inputIndex, string role)
          {
            // The attributes are duplicated so that changing layer and tags does not touch the
            // drawing's own attributes.
            var a = attributes != null ? attributes.Duplicate() : doc.CreateDefaultAttributes();
            if (!sourceLayers)
              a.LayerIndex = LayerFor(doc, planeName, role, layersMade);
            ClippingDrawingTags.Stamp(a, inputs, inputIndex, role);

            // A null role is counted as "(none)" but placed on the "Unclassified" layer.
            string key = role ?? "(none)";
            if (!counts.ContainsKey(key))
            {
              counts[key] = 0;
              order.Add(key);
            }
            counts[key]++;
            return a;
          }

          stopwatch.Restart();
          foreach (var item in drawing.Curves)
          {
            // Geometry is duplicated before transforming so the drawing's own geometry is not
            // moved. Null entries are skipped and never counted.
            var curve = item.Curve?.DuplicateCurve();
            if (curve == null)
              continue;
            curve.Transform(xform);
            // AttributesFor runs before the add, so role counts include items whose add failed,
            // while added holds only successful ids.
            var id = doc.Objects.AddCurve(curve, AttributesFor(item.Attributes, item.InputIndex, item.Role));
            if (id != Guid.Empty)
              added.Add(id);
          }
          foreach (var item in drawing.Points)
          {
            // Point3d is a struct, so transforming this copy leaves the item's point unchanged.
            var point = item.Point;
            point.Transform(xform);
            var id = doc.Objects.AddPoint(point, AttributesFor(item.Attributes, item.InputIndex, item.Role));
            if (id != Guid.Empty)
              added.Add(id);
          }
          foreach (var item in drawing.Surfaces)
          {
            var brep = item.Brep?.DuplicateBrep();
            if (brep == null)
              continue;
            brep.Transform(xform);
            var id = doc.Objects.AddBrep(brep, AttributesFor(item.Attributes, item.InputIndex, item.Role));
            if (id != Guid.Empty)
              added.Add(id);
          }
          foreach (var item in drawing.Hatches)
          {
            // Duplicate returns a base geometry type, so the cast recovers the Hatch, and a failed
            // cast is skipped like a null.
            var hatch = item.Hatch?.Duplicate() as Hatch;
            if (hatch == null)
              continue;
            hatch.Transform(xform);
            var id = doc.Objects.AddHatch(hatch, AttributesFor(item.Attributes, item.InputIndex, item.Role));
            if (id != Guid.Empty)
              added.Add(id);
          }
          foreach (var item in drawing.Annotations)
          {
            var annotation = item.Annotation?.Duplicate();
            if (annotation == null)
              continue;
            annotation.Transform(xform);
            var attr = AttributesFor(item.Attributes, item.InputIndex, item.Role);
            Guid id;
            // Text dots go through AddTextDot, and every other annotation goes through the generic
            // Add.
            if (annotation is TextDot textDot)
              id = doc.Objects.AddTextDot(textDot, attr);
            else
              id = doc.Objects.Add(annotation, attr);
            if (id != Guid.Empty)
              added.Add(id);
          }
          double addMs = stopwatch.Elapsed.TotalMilliseconds;

          // Read the tags back from the document: count the objects that carry a role,
          // and check that restyling from the stamped tag reproduces their attributes.
          int tagged = 0;
          // Restyled objects are a subset of the tagged ones, since both a role and a resolved
          // input index are required.
          int restyled = 0;
          int restyleSame = 0;
          int restyleMismatch = 0;
          foreach (var id in added)
          {
            var rhino = doc.Objects.FindId(id);
            if (rhino == null)
              continue;
            var attr = rhino.Attributes;
            string role = ClippingDrawingTags.GetRole(attr);
            if (role != null)
              tagged++;

            // A negative index means the stamped tag does not map back to any entry in inputs.
            int inputIndex = ClippingDrawingTags.FindInput(inputs, attr);
            if (inputIndex < 0 || role == null)
              continue;
            restyled++;

            var recomputed = new ObjectAttributes();
            // When ComputeAttributes fails, the object counts as restyled but as neither same nor
            // differ.
            if (!ClippingDrawing.ComputeAttributes(
                  inputs, inputIndex, role, cpStyle, m_params, doc.ModelUnitSystem, recomputed))
              continue;

            // Only colour, plot colour, linetype, plot weight and their sources are compared. The
            // layer is not compared, so the layers assigned in AttributesFor cause no mismatch.
            bool same =
              recomputed.ObjectColor == attr.ObjectColor
              && recomputed.PlotColor == attr.PlotColor
              && recomputed.LinetypeIndex == attr.LinetypeIndex
              && recomputed.PlotWeight == attr.PlotWeight
              && recomputed.ColorSource == attr.ColorSource
              && recomputed.LinetypeSource == attr.LinetypeSource
              && recomputed.PlotWeightSource == attr.PlotWeightSource
              && recomputed.PlotColorSource == attr.PlotColorSource;
            if (same)
              restyleSame++;
            else
              restyleMismatch++;
          }

          var sectionBox = drawing.SectionBoundingBox;
          var drawingBox = drawing.GetBoundingBox(true);
          var visible = drawing.GetBoundingBox(false);

          RhinoApp.WriteLine("TestClippingDrawingSDKCommon: {0}", planeName);
          RhinoApp.WriteLine(
            $"  inputs {inputs.Count} ({inputMs:F0} ms), create {createMs:F0} ms{(m_workerThread ? " on a worker thread" : "")}, add {added.Count} objects ({addMs:F0} ms)");
          RhinoApp.WriteLine(
            $"  curves {drawing.Curves.Length}, points {drawing.Points.Length}, surfaces {drawing.Surfaces.Length}, hatches {drawing.Hatches.Length}, annotations {drawing.Annotations.Length}");
          foreach (var role in order)
            RhinoApp.WriteLine("    {0,-34} {1}", role, counts[role]);
          // An invalid box reports a diagonal of 0 rather than failing.
          RhinoApp.WriteLine(
            "  section box diagonal {0:F3}, drawing box {1:F3} (visible {2:F3})",
            sectionBox.IsValid ? sectionBox.Diagonal.Length : 0.0,
            drawingBox.IsValid ? drawingBox.Diagonal.Length : 0.0,
            visible.IsValid ? visible.Diagonal.Length : 0.0);
          RhinoApp.WriteLine(
            $"  tags: {tagged} of {added.Count} objects carry a role, {restyled} resolve to a source; restyle round trip: {restyleSame} same, {restyleMismatch} differ");
          if (restyleMismatch > 0)
            RhinoApp.WriteLine(
              "  WARNING: ComputeAttributes did not reproduce Create's attributes on {0} objects.", restyleMismatch);
        }
      }

      // The redraw runs after both using blocks have disposed the drawing and the inputs.
      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
