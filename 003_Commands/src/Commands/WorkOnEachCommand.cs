/*
 * Base for commands that transform each selected entity about its own anchor, with a factor that
 * varies per entity. RunCommand collects objects under shared options and builds entities and
 * anchors. It then asks for one or two factors while the active generator previews results through
 * a display overlay and view sliders. At the end it steps through entities and the generator's
 * endless factor sequence together, passes each factor, the axes vector and the anchor plane to
 * the derived CreateTransform, and moves or copies the members. Options persist per derived type
 * name.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using Command = Rhino.Commands.Command;

namespace Commands.Commands
{
  [SuppressMessage("Design", "CA1067:Override Object.Equals(object) when implementing IEquatable<T>", Justification = "Abstract Command's Equals shouldn't be changed")]
  [SuppressMessage("Design", "CA1036:Override methods on comparable types", Justification = "Abstract Command's Equals shouldn't be changed")]
  public abstract class WorkOnEachCommand : Command
  {
    internal enum NUScaleAxes
    {
      All,
      XAxis,
      YAxis,
      ZAxis,
      XYPlane,
      YZPlane,
      XZPlane
    }

    /// <summary>
    /// The integer values are used directly as indices into the From option list and as the saved
    /// From setting, so the option names built in AddStandardOptions must stay in this order.
    /// </summary>
    internal enum PeculiarPointType
    {
      Centroid,
      BoundingBoxMiddleCenter,
      BoundingBoxBottomCenter,
      AnyBoundingBoxPoint,
      GumballAnchor
    }

    private const int DefaultSeedNumber = 1;
    private const double DefaultOffsetValue = 0.5;
    private const double SliderOffsetDistance = 10.0;
    private const double IntegrationTolerance = 1e-08;
    /// <summary>
    /// Sentinel meaning not yet set: Base and Max read as this value while their slider is hidden,
    /// and assigning it hides the slider.
    /// </summary>
    private const double GeneratorUninitialized = RhinoMath.UnsetValue;

    /// <summary>
    /// Intensity vectors for CreateTransform, indexed by the NUAxes option in the same order as
    /// AxesOptionNames; e.g. index 4 is (1, 1, 0), listed for XYPlane.
    /// </summary>
    protected static readonly Vector3d[] g_selectionAxes = new Vector3d[]
    {
      new Vector3d(1, 1, 1),
      new Vector3d(1, 0, 0),
      new Vector3d(0, 1, 0),
      new Vector3d(0, 0, 1),
      new Vector3d(1, 1, 0),
      new Vector3d(0, 1, 1),
      new Vector3d(1, 0, 1)
    };

    protected int m_seed_number = 1;
    /// <summary>
    /// Intensities handed to CreateTransform; reset from AxesOptionVectors whenever options are
    /// added or the axes option changes.
    /// </summary>
    protected Vector3d m_NU_vector = new Vector3d(1, 1, 1);
    /// <summary>
    /// Replaced with a fresh holder at the start of each run, then disposed and set to null when
    /// the run ends.
    /// </summary>
    internal GeneratorHolder m_holder = new GeneratorHolder(null);
    /// <summary>
    /// Current selection, in pick order or in serial-number order for preselected objects; cleared
    /// when the run ends.
    /// </summary>
    internal List<ObjRef> m_refs = new List<ObjRef>();
    internal PeculiarPointType m_peculiarPointType;
    internal int m_selectionAxesIndex;
    /// <summary>
    /// Rebuilt from m_refs whenever the selection or the Groups toggle changes; null outside a run.
    /// </summary>
    internal TransformEntityList m_entities;
    /// <summary>
    /// Document of the running command; Generator's constructor registers sliders through it, so it
    /// must be set before any generator is created.
    /// </summary>
    private RhinoDoc m_doc;
    /// <summary>
    /// The option objects are recreated by every AddStandardOptions call, taking their values from
    /// the saved settings.
    /// </summary>
    protected OptionToggle m_copy_toggle;
    protected OptionToggle m_hide_input_toggle;
    protected OptionToggle m_groups_toggle;
    protected OptionInteger m_seed_integer;

    protected WorkOnEachCommand() { }

    /// <summary>
    /// Supplied by each derived command: the transform for one entity from the axes intensities,
    /// its anchor plane and its factor. The preview and the final pass both call it, so what is
    /// drawn is what gets applied.
    /// </summary>
    protected abstract Transform CreateTransform(Vector3d intensities, Plane source_plane, double coefficient);

    protected virtual string SelectGeometryPrompt => Localization.LocalizeString("Select geometry to scale", 3986);
    protected virtual string FirstFactorPrompt => Localization.LocalizeString("First scale factor. Press Enter when done", 3988);
    protected virtual string SecondFactorPrompt => Localization.LocalizeString("Second scale factor. Press Enter when done", 3989);
    protected virtual LocalizeStringPair FactorOptionName => Localization.LocalizeCommandOptionName("Factor", 3996);
    protected virtual LocalizeStringPair AxesOptionName => Localization.LocalizeCommandOptionName("NUAxes", 3995);
    protected virtual LocalizeStringPair[] AxesOptionNames => new LocalizeStringPair[]
    {
      Localization.LocalizeCommandOptionValue("All", 4008),
      Localization.LocalizeCommandOptionValue("XAxis", 4009),
      Localization.LocalizeCommandOptionValue("YAxis", 4010),
      Localization.LocalizeCommandOptionValue("ZAxis", 4011),
      Localization.LocalizeCommandOptionValue("XYPlane", 4012),
      Localization.LocalizeCommandOptionValue("YZPlane", 4013),
      Localization.LocalizeCommandOptionValue("XZPlane", 4014)
    };
    /// <summary>
    /// Must hold at least as many vectors as AxesOptionNames has names, because the saved index is
    /// checked against the names and then used to index this array.
    /// </summary>
    protected virtual Vector3d[] AxesOptionVectors => g_selectionAxes;
    protected virtual int DefaultAxesOptionIndex => 0;
    internal virtual PeculiarPointType DefaultPeculiarPointType => PeculiarPointType.Centroid;
    /// <summary>
    /// Defaults applied by InitializeGeneratorLimits only to a value that is still unset; a
    /// non-null DefaultSliderRange also replaces the matching slider's range at that point.
    /// </summary>
    protected virtual double DefaultBase => 0.5;
    protected virtual double DefaultMax => 1.0;
    protected virtual Interval? DefaultSliderRange => null;

    /// <summary>
    /// Anchors, the bounding-box pick and the attractor circles are all measured against this plane
    /// of the active view's active viewport.
    /// </summary>
    public static Plane GetCPlane(RhinoDoc doc)
    {
      return doc.Views.ActiveView.ActiveViewport.ConstructionPlane();
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Must come before the first generator is created, since Generator's constructor registers
      // its sliders through m_doc.
      m_doc = doc;
      // A fresh holder for this run; AddStandardOptions fills it with the generator named by the
      // saved Mode setting.
      m_holder = new GeneratorHolder(null);

      GetObject geometry_selection_go = CreateGeometrySelector();

      // Add options to input
      AddStandardOptions(geometry_selection_go, doc, false,
                              out int copy_option, out int hide_input_option, out int groups_option, out int from_option, out int axes_option, out int mode_option,
                              out int seed_option, out int start_option, out int end_option);

      // GroupSelect follows the Groups toggle, so clicking a grouped object selects its whole
      // group only while groups are respected.
      geometry_selection_go.GroupSelect = m_groups_toggle.CurrentValue;
      geometry_selection_go.SetCommandPrompt(SelectGeometryPrompt);
      // offset stays Unset until an AnyBoundingBoxPoint pick fills it; setting it back to Unset
      // makes the next UpdateAnchors prompt again.
      var offset = Vector3d.Unset;
      try
      {
        // Mark the generator's base as not yet set so that InitializeGeneratorLimits applies the defaults.
        m_holder.Generator.Base = GeneratorUninitialized;

        GetResult geometry_result;
        // Minimum 1 and maximum 0 accept any number of objects; after each option the loop prompts
        // again, so options can be changed before or between picks.
        while ((geometry_result = geometry_selection_go.GetMultiple(minimumNumber: 1, maximumNumber: 0)) != GetResult.Cancel)
        {
          if (geometry_result == GetResult.Option)
          {
            Result commandResult = ConsumeStandardOptions(geometry_selection_go, copy_option, hide_input_option, groups_option, from_option, axes_option, mode_option, seed_option,
              start_option, end_option, doc, ref offset, out var generatorChanged, out var entitiesChanged);
            if (generatorChanged)
            {
              // A new generator was instantiated. Clear the option set and re-add it so the
              // option indices match the new generator.
              geometry_selection_go.ClearCommandOptions();
              AddStandardOptions(geometry_selection_go, doc, true,
                                out copy_option, out hide_input_option, out groups_option, out from_option, out axes_option, out mode_option,
                                out seed_option, out start_option, out end_option);
            }

            if (commandResult != Result.Success)
              return commandResult;

            geometry_selection_go.GroupSelect = m_groups_toggle.CurrentValue;
            // Objects already gathered, e.g. preselected ones, are read again so entities follow
            // the changed options. They are then selected again in the document so they stay
            // selected for the repeated prompt.
            if (geometry_selection_go.ObjectCount > 0)
              CurrentlyGoSelectedItem(geometry_selection_go);
            ReSelectAll();
            continue;
          }

          // A pick ended the get, or objects were already selected when it ended: capture them and
          // leave the selection loop.
          if (geometry_result == GetResult.Object || geometry_selection_go.ObjectCount > 0)
          {
            CurrentlyGoSelectedItem(geometry_selection_go);
            break;
          }

          // Any other result, such as Enter with nothing picked, cancels unless earlier option
          // handling already captured objects; in that case anchors are refreshed and the prompt
          // repeats.
          if (m_refs.Count == 0)
            return Result.Cancel;

          Result updateResult = UpdateAnchors(doc, ref offset);
          if (updateResult != Result.Success)
            return updateResult;
          m_holder.Generator.UpdateTracking(m_entities);
        }

        // The loop also ends on Cancel, so this separates a cancel from the break after a pick.
        if (geometry_result == GetResult.Cancel)
          return Result.Cancel;

        // Anchors must exist before UpdateTracking, which places the sliders on the first and last
        // anchors, and before any preview is drawn.
        Result finalUpdateResult = UpdateAnchors(doc, ref offset);
        if (finalUpdateResult != Result.Success)
          return finalUpdateResult;
        m_holder.Generator.UpdateTracking(m_entities);
        // Second stage: a GetOption that takes numbers, including zero, and Enter, used for the
        // one or two factor values.
        var factorsGetOption = new GetOption();
        factorsGetOption.AcceptNumber(true, true);
        factorsGetOption.AcceptNothing(true);


        // Adding the options again recreates the generator from the saved Mode. The holder copies
        // slider values and tracking points from the previous generator, so the tracking just set
        // survives. With secondRequest true, the move options are added for generators with
        // movable locations.
        AddStandardOptions(factorsGetOption, doc, true,
                           out copy_option, out hide_input_option, out groups_option, out from_option, out axes_option, out mode_option,
                           out seed_option, out start_option, out end_option);
        
        InitializeGeneratorLimits();

        Point3d point = default;
        // Counts factors entered: 0 before the first, 1 after it, 2 after the second.
        int step = 0;
        // Whether the inputs are currently hidden, so Hide and Show run only when the toggle
        // changes and the finally block knows to show them again.
        bool isHidden = false;
        GetResult factors_result;
        try
        {
          while (true)
          {
            if (m_hide_input_toggle.CurrentValue)
            {
              if (isHidden != m_hide_input_toggle.CurrentValue)
              {
                isHidden = m_hide_input_toggle.CurrentValue;

                if (isHidden && m_refs != null)
                {
                  for (var i = 0; i < m_refs.Count; ++i)
                    m_doc.Objects.Hide(m_refs[i], true);
                }
              }
            }
            else if (!m_hide_input_toggle.CurrentValue)
            {
              if (isHidden)
              {
                isHidden = m_hide_input_toggle.CurrentValue;

                if (m_refs != null)
                {
                  for (var i = 0; i < m_refs.Count; ++i)
                    m_doc.Objects.Show(m_refs[i], true);
                }
              }
            }
            // Redrawn on every pass so the overlay preview follows changed options, factors and
            // visibility.
            doc.Views.Redraw();
            SetPromptForStep(factorsGetOption, step);
            factors_result = factorsGetOption.Get();


            if (factors_result == GetResult.Cancel)
              return Result.Cancel;

            // The first number sets Base and the second sets Max; once step reaches 2, further
            // numbers change nothing.
            if (factors_result == GetResult.Number)
            {
              if (step == 0)
              {
                ++step;
                m_holder.Generator.Base = factorsGetOption.Number();
              }
              else if (step == 1)
              {
                ++step;
                m_holder.Generator.Max = factorsGetOption.Number();
              }

              if (ShouldExitFactorLoop(step))
                break;

              continue;
            }

            // A picked point ends the factor stage unless it equals the first entity's anchor
            // origin, which is refused with a message, and the prompt repeats.
            if (factors_result == GetResult.Point)
            {
              point = factorsGetOption.Point();

              if (m_entities == null || m_entities.Count < 1)
                return Result.Cancel;

              if (point != m_entities[0].Anchor.Origin)
                break;

              RhinoApp.WriteLine(Localization.LocalizeString("Cannot use selected point. Choose a new one, or cancel.", 3987));

            }
            else if (factors_result == GetResult.Option)
            {
              // Captured before the option is consumed, because a generator change re-adds the
              // options and reassigns from_option.
              bool rebuild_anchors = factorsGetOption.OptionIndex() == from_option;

              Result commandResult = ConsumeStandardOptions(
                factorsGetOption,
                copy_option, hide_input_option, groups_option, from_option, axes_option, mode_option, seed_option,
                start_option, end_option,
                doc, ref offset,
                out var generatorChanged,
                out var entitiesChanged);

              if (commandResult != Result.Success)
                return commandResult;

              if (generatorChanged)
              {
                // A new generator was instantiated. Clear the option set and re-add it so the
                // option indices match the new generator.
                factorsGetOption.ClearCommandOptions();
                AddStandardOptions(factorsGetOption, doc, true,
                                   out copy_option, out hide_input_option, out groups_option, out from_option, out axes_option, out mode_option,
                                   out seed_option, out start_option, out end_option);
                InitializeGeneratorLimits();
              }

              // Anchors are rebuilt only for a From change or a regrouping; other options just
              // loop so the next redraw shows them.
              if (!rebuild_anchors && !entitiesChanged)
                continue;

              Result updateResult = UpdateAnchors(doc, ref offset);
              if (updateResult == Result.Success)
                continue;
              return updateResult;
            }
            else if (factors_result == GetResult.Nothing)
            {
              // Enter ends the stage at once for one-value generators. For two-value generators,
              // Enter at the first prompt keeps the current Base and moves on to the second
              // prompt, and Enter there finishes.
              if (ShouldExitOnNothing(ref step))
                break;
            }
            else
            {
              // Any other result aborts with an exception; both finally blocks still run, showing
              // hidden inputs and disposing the generator.
              throw new InvalidOperationException($"Unexpected GetResult value: {factors_result}");
            }
          }
        }
        finally
        {
          // Runs on every way out of the factor loop, including cancel and exceptions, so inputs
          // hidden by HideInput reappear.
          if (isHidden && m_refs != null)
          {
            for (var i = 0; i < m_refs.Count; ++i)
              m_doc.Objects.Show(m_refs[i], true);
          }
        }

        m_holder.Generator.Reset();

        // One enumerator for the whole pass, created the same way as in Draw, so random values
        // continue one seeded sequence across entities and the result matches the preview drawn
        // with the same settings.
        IEnumerator<double> factorsEnumerator = m_holder.Generator.GetEnumerator();

        bool makeACopy = m_copy_toggle.CurrentValue;
        for (int i = 0; i < m_entities.Count; ++i)
        {
          TransformEntity entity = m_entities[i];
          // Must be set before MoveNext, because the gradient and attractor generators read
          // CurrentPoint when producing the next factor.
          m_holder.Generator.CurrentPoint = entity.Anchor.Origin;
          if (!factorsEnumerator.MoveNext())
            break;

          double factor = factorsEnumerator.Current;
          Transform x = CreateTransform(m_NU_vector, entity.Anchor, factor);

          // When copying an entity with more than one member, collect the new object ids
          // so the copies can be gathered into a new group afterwards.
          List<Guid> newMemberIds = makeACopy && entity.Members.Count > 1
            ? new List<Guid>()
            : null;

          foreach (ObjRef reference in entity.Members)
          {
            // deleteOriginal is the inverse of Copy: without Copy the members are replaced in
            // place, and with Copy the originals stay and the new ids are collected.
            Guid returned_guid = doc.Objects.Transform(reference, x, deleteOriginal: !makeACopy);
            if (newMemberIds != null && returned_guid != Guid.Empty)
              newMemberIds.Add(returned_guid);
          }

          // A new group is made only if at least two copies returned an id other than Guid.Empty.
          if (newMemberIds != null && newMemberIds.Count > 1)
          {
            int newGroupIndex = doc.Groups.Add();
            if (newGroupIndex >= 0)
              doc.Groups.AddToGroup(newGroupIndex, newMemberIds);
          }
        }
      }
      finally
      {
        // Runs on every exit. The holder is disposed before m_doc is cleared, because the
        // generator removes its sliders through the command's m_doc. The remaining run state is
        // then reset for the next run.
        m_holder.Dispose();
        m_holder = null;
        m_doc = null;
        m_refs.Clear();
        m_entities = null;
      }
      return Result.Success;
    }

    /// <summary>
    /// Accepts points, curves, surfaces, polysurfaces, meshes, annotations, blocks, details,
    /// hatches, SubDs and extrusions, and allows both preselection and selection after the prompt.
    /// </summary>
    private GetObject CreateGeometrySelector()
    {
      var geometry_selection_go = new GetObject
      {
        GeometryFilter = ObjectType.PointSet | ObjectType.Curve | ObjectType.Surface | ObjectType.Brep | ObjectType.Mesh |
                         ObjectType.Annotation | ObjectType.InstanceReference | ObjectType.Detail | ObjectType.Hatch |
                         ObjectType.SubD | ObjectType.Extrusion
      };

      geometry_selection_go.EnablePreSelect(true, false);
      geometry_selection_go.EnablePressEnterWhenDonePrompt(true);
      // Post-selection does not clear the current selection, so objects selected again by
      // ReSelectAll remain part of the pick.
      geometry_selection_go.DeselectAllBeforePostSelect = false;
      geometry_selection_go.EnablePostSelect(true);
      return geometry_selection_go;
    }

    /// <summary>
    /// Replaces m_refs with the GetObject's current picks, dropping null references, and rebuilds
    /// the entities from them.
    /// </summary>
    private void CurrentlyGoSelectedItem(GetObject geometry_selection_go)
    {
      if (geometry_selection_go is null)
        return;

      int length = geometry_selection_go.ObjectCount;
      m_refs.Clear();
      if (length > 0)
        m_refs.Capacity = length;

      for (int i = 0; i < length; ++i)
      {
        ObjRef reference = geometry_selection_go.Object(i);
        if (reference is object)
          m_refs.Add(reference);
      }

      // Preselected objects are sorted by their runtime serial number.
      if (geometry_selection_go.ObjectsWerePreselected)
        m_refs.Sort(CompareByRuntimeSerialNumber);

      RebuildEntities();
    }

    /// <summary>
    /// Objects that no longer resolve count as serial 0 and sort first; e.g. serials 12, 7 and 9
    /// sort to 7, 9, 12.
    /// </summary>
    private static int CompareByRuntimeSerialNumber(ObjRef first, ObjRef second)
    {
      uint x = first.Object()?.RuntimeSerialNumber ?? 0;
      uint y = second.Object()?.RuntimeSerialNumber ?? 0;
      return x.CompareTo(y);
    }

    private void RebuildEntities()
    {
      // Groups are respected while the toggle does not exist yet.
      m_entities = TransformEntityList.Create(m_refs, m_groups_toggle?.CurrentValue ?? true);
    }

    /// <summary>
    /// Cancels on an empty entity list. For AnyBoundingBoxPoint with no offset yet, the user picks
    /// one point against the first entity's box, and that normalized offset is applied to every
    /// entity. For example, a pick at the centre of the first box's top face gives (0.5, 0.5, 1),
    /// which is the same face centre on each entity.
    /// </summary>
    private Result UpdateAnchors(RhinoDoc doc, ref Vector3d offset)
    {
      if (m_entities == null || m_entities.Count == 0)
        return Result.Cancel;

      // When AnyBoundingBoxPoint is selected, we need to capture the reference point before computing anchors
      if (m_peculiarPointType == PeculiarPointType.AnyBoundingBoxPoint && offset == Vector3d.Unset)
      {
        Result pointResult = PromptForBoundingBoxPoint(m_entities[0], doc, out offset);
        if (pointResult != Result.Success)
          return pointResult;
      }

      m_entities.ComputeAnchors(GetCPlane(doc), m_peculiarPointType, offset);
      return Result.Success;
    }

    /// <summary>
    /// Selects each stored object again, skipping references whose object can no longer be found.
    /// </summary>
    private void ReSelectAll()
    {
      if (m_refs == null || m_refs.Count == 0)
        return;

      foreach (ObjRef reference in m_refs)
      {
        RhinoObject rh_object = reference?.Object();
        rh_object?.Select(true, true, false, true, true, true);
      }
    }

    //This needs to be called after table of possible options is created and before the user is asked to select a factor
    private void InitializeGeneratorLimits()
    {
      // Only sentinel values are replaced, so factors typed earlier or copied from a previous
      // generator survive.
      if (m_holder.Generator.Base == GeneratorUninitialized)
      {
        m_holder.Generator.Base = DefaultBase;
        if (DefaultSliderRange.HasValue)
          m_holder.Generator.m_from_slider.Range = DefaultSliderRange.Value;
      }

      // Max gets a default only for two-value generators; a uniform generator keeps its to slider
      // hidden.
      if (m_holder.Generator is WithMaxGenerator maxGen && maxGen.Max == GeneratorUninitialized)
      {
        maxGen.Max = DefaultMax;
        if (DefaultSliderRange.HasValue)
          maxGen.m_to_slider.Range = DefaultSliderRange.Value;
      }

      // Keep the count of the selection order generator in step with the number of entities.
      if (m_holder.Generator is SelectionOrderGenerator selGen)
        selGen.Count = m_entities?.Count ?? 0;
    }

    private void SetPromptForStep(GetOption getOption, int step)
    {
      string factorsPrompt = step == 0 ? FirstFactorPrompt : step == 1 ? SecondFactorPrompt : Localization.LocalizeString("Press Enter when done", 3990);
      getOption.SetCommandPrompt(factorsPrompt);
    }

    /// <summary>
    /// Two-value generators finish after the second number and one-value generators after the
    /// first; e.g. a gradient exits at step 2, uniform at step 1.
    /// </summary>
    private bool ShouldExitFactorLoop(int step)
    {
      return (step == 2 && m_holder.Generator.UsesTo) || (step == 1 && !m_holder.Generator.UsesTo);
    }

    private bool ShouldExitOnNothing(ref int step)
    {
      if (!m_holder.Generator.UsesTo)
        return true;

      if (m_holder.Generator.UsesTo && step++ == 1)
        return true;

      return false;
    }

    /// <summary>
    /// On success, offset holds the pick's normalized position in the first entity's box; a
    /// cancelled pick returns Cancel, which ends the command.
    /// </summary>
    private Result PromptForBoundingBoxPoint(TransformEntity entity, RhinoDoc doc, out Vector3d offset)
    {
      //Default to center
      offset = new Vector3d(0.5, 0.5, 0.5);

      // Create a GetPoint with the bounding box displayed
      using (var gp = new GetPoint())
      {
        // Get the bounding box and enable object snap to its corners
        Box box = entity.WorldBox(GetCPlane(doc));
        // The box corners are offered as snap points, so picking a corner gives offsets of exactly
        // 0 or 1.
        gp.AddSnapPoints(box.GetCorners());

        // Display the bounding box during the pick
        Color boxColor = ApplicationSettings.AppearanceSettings.CrosshairColor;
        gp.DynamicDraw += (o, e) =>
        {
          e.Display.DrawBox(box, boxColor);
        };

        gp.SetCommandPrompt(Localization.LocalizeString("Point relative to the bounding box", 4070));
        gp.PermitConstraintOptions(true);
        GetResult result = gp.Get();

        if (result != GetResult.Point)
          return Result.Cancel;

        Point3d picked = gp.Point();

        // Compute the offset from the pick point to the bounding box
        // The offset is normalized to [0,1] relative to the box dimensions
        // 0 = min, 0.5 = center, 1 = max
        Box localBox = box;
        // Centring the plane makes each box interval symmetric about zero, so plane parameters and
        // the signed distance normalize directly; e.g. on a box 4 wide, a pick 1 unit right of
        // centre gives (1 - (-2)) / 4 = 0.75.
        localBox.RepositionBasePlane(localBox.Center);

        // Calculate closest parameters for the picked point
        localBox.Plane.ClosestParameter(picked, out double paramX, out double paramY);
        // The signed distance from the centred plane serves as the Z parameter.
        double paramZ = localBox.Plane.DistanceTo(picked);

        // Normalize to [0,1] range
        double offsetX = CalculateNormalizedDistance(paramX, localBox.X);
        double offsetY = CalculateNormalizedDistance(paramY, localBox.Y);
        double offsetZ = CalculateNormalizedDistance(paramZ, localBox.Z);

        // Store the calculated offset for use in anchor computation
        offset = new Vector3d(offsetX, offsetY, offsetZ);

        return Result.Success;
      }
    }

    /// <summary>
    /// Calculates a normalized offset component of a parameter within an interval.
    /// </summary>
    /// <param name="parameter">The parameter value in the interval's coordinate space.</param>
    /// <param name="interval">The interval to normalize against.</param>
    private static double CalculateNormalizedDistance(double parameter, Interval interval)
    {
      double length = interval.Length;
      // A flat dimension of length 0 gives 0.5. Results outside 0 to 1 are kept, so a pick outside
      // the box puts anchors outside every box in the same proportion.
      return length == 0 ? DefaultOffsetValue : (parameter - interval.Min) / length;
    }

    /// <summary>
    /// Acts on the option just chosen and saves its new value under the command's settings. It
    /// reports what the caller must redo: generator_changed for a new generator and
    /// entities_changed for a regrouping.
    /// </summary>
    private Result ConsumeStandardOptions(GetBaseClass geometry_selection_go,
                                                  int copy_option, int hide_input_option, int groups_option, int from_option, int axes_option,
                                                        int mode_option, int seed_option, int start_option, int end_option,
                                                  RhinoDoc doc, ref Vector3d offset, out bool generator_changed, out bool entities_changed)
    {
      generator_changed = false;
      entities_changed = false;
      // Settings are keyed by the concrete type name, so each derived command keeps its own saved
      // values.
      var settings = CommandsPlugIn.Instance.CommandSettings(GetType().Name);
      int k = geometry_selection_go.OptionIndex();

      // The OptionToggle objects were passed by ref and already hold the new value, so only saving
      // remains.
      if (k == copy_option)//Copies Option
        settings.SetBool("Copy", m_copy_toggle.CurrentValue);
      else if (k == hide_input_option)//hide_input Option
        settings.SetBool("Hide", m_hide_input_toggle.CurrentValue);
      else if (k == groups_option)//Groups Option
      {
        settings.SetBool("Groups", m_groups_toggle.CurrentValue);
        // Preserve any objects the user has already selected — we only need entities recomputed
        // so the anchors line up with the new grouping behaviour.
        RebuildEntities();
        entities_changed = true;
      }
      else if (k == from_option)//From option
      {
        // Look up peculiar point type using 0-based index
        m_peculiarPointType = (PeculiarPointType)geometry_selection_go.Option().CurrentListOptionIndex;
        settings.SetInteger("From", (int)m_peculiarPointType);

        // Clear the reference offset when switching away from AnyBoundingBoxPoint mode
        if (m_peculiarPointType != PeculiarPointType.AnyBoundingBoxPoint)
          offset = Vector3d.Unset;
      }
      else if (k == axes_option)//Axes option
      {
        m_selectionAxesIndex = geometry_selection_go.Option().CurrentListOptionIndex;
        // The list index addresses AxesOptionVectors directly, so the two arrays must line up.
        m_NU_vector = AxesOptionVectors[m_selectionAxesIndex];
        settings.SetInteger("NUAxes", m_selectionAxesIndex);
      }
      else if (k == mode_option)//Mode option
      {
        // List indices 0 to 4 follow the same order as CreateGeneratorByIndex: Uniform,
        // SelectionOrder, Random, Gradient, Attractor.
        int index = geometry_selection_go.Option().CurrentListOptionIndex;
        // Settings are stored as 0-based indices (not 1-based).
        settings.SetInteger("Mode", index);

        Result result = InstantiateGeneratorFromIndex(index, m_holder, doc);
        // Set even when creation fails, so the caller rebuilds the options before returning that
        // result.
        generator_changed = true;
        if (result != Result.Success)
          return result;
      }
      else if (k == seed_option)//Seed option
      {
        m_seed_number = m_seed_integer.CurrentValue;
        settings.SetInteger("Seed", m_seed_number);

        // The live random generator takes the seed; each enumerator it creates afterwards restarts
        // from this seed.
        if (m_holder.Generator is RandomGenerator generator)
          generator.Seed = m_seed_number;
      }
      else if (k == start_option)//Move start point option
      {
        // Start and end moves apply only to generators with movable locations; for others the
        // option does nothing.
        if (m_holder.Generator != null && m_holder.Generator.LocationsAreMovable)
          return HandleMoveLocation(m_holder.Generator, m_entities, isStartPoint: true);
      }
      else if (k == end_option)//Move end point option
      {
        if (m_holder.Generator != null && m_holder.Generator.LocationsAreMovable)
          return HandleMoveLocation(m_holder.Generator, m_entities, isStartPoint: false);
      }
      return Result.Success;
    }

    /// <summary>
    /// Hides the slider being moved while the user picks and drags its tracking point along with
    /// the cursor through DynamicDraw. The picked point is stored on success, and the slider is
    /// shown again on every way out.
    /// </summary>
    private static Result HandleMoveLocation(Generator generator, TransformEntityList entities, bool isStartPoint)
    {
      ConceptualSliderEntity slider = isStartPoint ? generator.m_from_slider : generator.m_to_slider;
      var trackingPoint = isStartPoint ? generator.FromTrackedLocation : generator.ToTrackedLocation;
      string prompt = isStartPoint ? Localization.LocalizeString("Move Attractor Start Point", 3991) : Localization.LocalizeString("Move Attractor End Point", 3992);

      slider.Visible = false;
      try
      {
        using (var gp = new GetPoint())
        {
          gp.SetCommandPrompt(prompt);
          gp.PermitObjectSnap(true);
          gp.EnableObjectSnapCursors(true);

          if (isStartPoint)
            gp.DynamicDraw += generator.MoveStartLocation;
          else
            gp.DynamicDraw += generator.MoveEndLocation;

          if (trackingPoint != null)
            gp.SetBasePoint(trackingPoint.Value, true);

          // Entity anchors become snap points once they are ready, so a location can be set
          // exactly on an anchor.
          if (entities != null && entities.AnchorsReady && entities.Count > 0)
          {
            Point3d[] anchors = new Point3d[entities.Count];
            for (int i = 0; i < entities.Count; ++i)
              anchors[i] = entities[i].Anchor.Origin;

            gp.AddSnapPoints(anchors);
          }

          gp.Get();

          // A cancelled pick is returned to the caller, which returns it from RunCommand.
          if (gp.CommandResult() != Result.Success)
            return gp.CommandResult();

          if (isStartPoint)
            generator.FromTrackedLocation = gp.Point();
          else
            generator.ToTrackedLocation = gp.Point();

          return Result.Success;
        }
      }
      finally
      {
        slider.Visible = true;
      }
    }

    //holder is the value to assign to a generator based on the mode index
    private Result InstantiateGeneratorFromIndex(int index, GeneratorHolder holder, RhinoDoc doc)
    {
      // Assigning through the holder copies slider state from the previous generator and disposes
      // it.
      holder.Generator = CreateGeneratorByIndex(index);
      return Result.Success;
    }

    /// <summary>
    /// Index 4 and anything else give an AttractorGenerator. Every generator starts with unset
    /// locations, so its sliders stay unregistered until a value shows them.
    /// </summary>
    private Generator CreateGeneratorByIndex(int index)
    {
      switch (index)
      {
        case 0: return new SameGenerator(this, Point3d.Unset);
        case 1: return new SelectionOrderGenerator(this, Point3d.Unset, Point3d.Unset, 0);
        case 2: return new RandomGenerator(this, Point3d.Unset, Point3d.Unset, m_seed_number);
        case 3: return new GradientGenerator(this, Point3d.Unset, Point3d.Unset);
        default: return new AttractorGenerator(this, Point3d.Unset, Point3d.Unset);
      }
    }

    /// <summary>
    /// Reads every saved option, recreates the generator from the saved Mode, builds fresh option
    /// objects and adds the options in a fixed order, returning their indices; options not added
    /// keep -1.
    /// </summary>
    private Result AddStandardOptions(GetBaseClass geometry_selection_go, RhinoDoc doc, bool secondRequest,
                                                        out int copy_option, out int hide_input_option, out int groups_option, out int from_option, out int axes_option,
                                                        out int mode_option, out int seed_option, out int start_option, out int end_option)
    {
      copy_option = hide_input_option = groups_option = from_option = axes_option = -1;
      seed_option = start_option = end_option = -1;

      PersistentSettings settings = CommandsPlugIn.Instance.CommandSettings(GetType().Name);

      // A negative saved seed falls back to 1.
      m_seed_number = settings.GetInteger("Seed", DefaultSeedNumber);
      if (m_seed_number < 0)
        m_seed_number = DefaultSeedNumber;

      int modeIndex = settings.GetInteger("Mode", 0);
      // A saved mode outside 0 to 4 falls back to Uniform.
      if (modeIndex < 0 || modeIndex > 4)
        modeIndex = 0;

      // Created before the option list so the Seed and move options below can depend on the
      // generator's type.
      Result result = InstantiateGeneratorFromIndex(modeIndex, m_holder, doc);
      mode_option = geometry_selection_go.AddOptionList(FactorOptionName,
                                                        new[]
                                                        {
                                                          Localization.LocalizeCommandOptionValue("Uniform", 4015),
                                                          Localization.LocalizeCommandOptionValue("SelectionOrder", 4016),
                                                          Localization.LocalizeCommandOptionValue("Random", 4017),
                                                          Localization.LocalizeCommandOptionValue("Gradient", 4018),
                                                          Localization.LocalizeCommandOptionValue("Attractor", 4019)

                                                        },
                                                        modeIndex);
      if (result != Result.Success)
        return result;

      // Seed appears only for the random mode; the OptionInteger has a lower limit of 0.
      if (m_holder?.Generator is RandomGenerator)
      {
        m_seed_integer = new OptionInteger(m_seed_number, true, 0);

        seed_option = geometry_selection_go.AddOptionInteger(
              Localization.LocalizeCommandOptionName("Seed", 1452),
              ref m_seed_integer);
      }

      // Only requests made with secondRequest true offer move options, so the first selection
      // prompt never shows them.
      if (secondRequest)
      {
        if (m_holder?.Generator?.LocationsAreMovable == true)
        {
          start_option = geometry_selection_go.AddOption(m_holder.Generator.StartLocationOptionName);
          end_option = geometry_selection_go.AddOption(m_holder.Generator.EndLocationOptionName);
        }
      }

      var centroid = Localization.LocalizeCommandOptionValue("Centroid", 4003);
      var boundingBoxMiddleCenter = Localization.LocalizeCommandOptionValue("BoundingBoxMiddleCenter", 4004);
      var boundingBoxBottomCenter = Localization.LocalizeCommandOptionValue("BoundingBoxBottomCenter", 4005);
      var anyBoundingBoxPoint = Localization.LocalizeCommandOptionValue("AnyBoundingBoxPoint", 4006);
      var gumballAnchor = Localization.LocalizeCommandOptionValue("GumballAnchor", 4007);

      // Must stay in the order of PeculiarPointType, whose integer values are used as the list
      // indices.
      var peculiarPointTypesOptions = new[]
      {
        centroid,
        boundingBoxMiddleCenter,
        boundingBoxBottomCenter,
        anyBoundingBoxPoint,
        gumballAnchor
      };

      var axesOptionNames = this.AxesOptionNames;

      // A saved value outside the enum range falls back to DefaultPeculiarPointType.
      m_peculiarPointType = (PeculiarPointType)settings.GetInteger("From", (int)DefaultPeculiarPointType);
      if (m_peculiarPointType < 0 || m_peculiarPointType > PeculiarPointType.GumballAnchor)
        m_peculiarPointType = DefaultPeculiarPointType;

      // Option list uses 0-based values: pass peculiar point type as its own index.
      // CurrentListOptionIndex also returns a 0-based index.
      from_option = geometry_selection_go.AddOptionList(Localization.LocalizeCommandOptionName("From", 3994),
        peculiarPointTypesOptions,
        (int)m_peculiarPointType);

      // Option list uses 0-based values: pass axes index as its own index.
      // CurrentListOptionIndex also returns a 0-based index.
      m_selectionAxesIndex = settings.GetInteger("NUAxes", DefaultAxesOptionIndex);
      // Checked against the names array, which AxesOptionVectors must match in length.
      if (m_selectionAxesIndex < 0 || m_selectionAxesIndex >= axesOptionNames.Length)
        m_selectionAxesIndex = DefaultAxesOptionIndex;

      m_NU_vector = AxesOptionVectors[m_selectionAxesIndex];

      axes_option = geometry_selection_go.AddOptionList(AxesOptionName, axesOptionNames, m_selectionAxesIndex);


      bool value = settings.GetBool("Copy", false);
      // Copy and HideInput default to off and Groups to on; each toggle shows No for off and Yes
      // for on.
      m_copy_toggle = new OptionToggle(value, Localization.LocalizeCommandOptionValue("No", 3999), Localization.LocalizeCommandOptionValue("Yes", 4000));

      copy_option = geometry_selection_go.AddOptionToggle(Localization.LocalizeCommandOptionName("Copy", 3993), ref m_copy_toggle);


      bool value2 = settings.GetBool("Hide", false);
      m_hide_input_toggle = new OptionToggle(value2, Localization.LocalizeCommandOptionValue("No", 4001), Localization.LocalizeCommandOptionValue("Yes", 4002));

      hide_input_option = geometry_selection_go.AddOptionToggle(Localization.LocalizeCommandOptionName("HideInput", 4052), ref m_hide_input_toggle);

      bool value3 = settings.GetBool("Groups", true);
      m_groups_toggle = new OptionToggle(value3, Localization.LocalizeCommandOptionValue("No", 4077), Localization.LocalizeCommandOptionValue("Yes", 4078));

      groups_option = geometry_selection_go.AddOptionToggle(Localization.LocalizeCommandOptionName("Groups", 4074), ref m_groups_toggle);

      return Result.Success;
    }

    /// <summary>
    /// Holds one generator at a time and owns it: replacing the generator or disposing the holder
    /// disposes the old generator.
    /// </summary>
    internal sealed class GeneratorHolder : IDisposable
    {
      private Generator m_generator;
      private bool m_disposed;

      internal Generator Generator
      {
        get => m_generator;
        set
        {
          // Assigning the current instance again does nothing, so it is neither copied into itself
          // nor disposed.
          if (ReferenceEquals(m_generator, value))
            return;

          if (m_generator != null)
          {
            // The new generator takes values, ranges, tracking points and visibility from the old
            // one before the old one is disposed and its sliders removed; assigning null disposes
            // the old one without copying.
            value?.CopyFrom(m_generator);
            m_generator.Dispose();
          }

          m_generator = value;
        }
      }

      public GeneratorHolder(Generator disposable)
      {
        m_generator = disposable;
      }

      public void Dispose()
      {
        if (m_disposed)
          return;

        m_generator?.Dispose();
        m_generator = null;
        m_disposed = true;
      }
    }

    /// <summary>
    /// Produces an endless sequence of factors, one per entity, and owns two sliders. The from
    /// slider holds Base and the to slider holds Max. Their tracking points are the locations the
    /// gradient and attractor modes measure from, and a hidden slider means its value is unset.
    /// </summary>
    internal abstract class Generator : IEnumerable<double>, IDisposable
    {
      internal ConceptualSliderEntity m_from_slider;
      internal ConceptualSliderEntity m_to_slider;
      protected bool m_disposed;
      protected WorkOnEachCommand m_command;
      public abstract IEnumerator<double> GetEnumerator();
      
      /// <summary>
      /// True for generators that need a second value; it drives the prompts, the exit checks and
      /// whether CopyFrom keeps the to slider visible.
      /// </summary>
      public virtual bool UsesTo => false;
      

      /// <summary>
      /// Adds both sliders to the document's view UI, places the to slider 10 units along each axis
      /// from the location, and hides both. It also subscribes Draw to every display overlay until
      /// disposal.
      /// </summary>
      public Generator(WorkOnEachCommand command, Point3d location)
      {
        m_command = command;

        m_from_slider = new ConceptualSliderEntity(location);
        command.m_doc.ViewUserInterface.Add(m_from_slider.Slider);
        command.m_doc.ViewUserInterface.Add(m_from_slider.Grip);


        m_to_slider = new ConceptualSliderEntity(location + new Point3d(SliderOffsetDistance, SliderOffsetDistance, SliderOffsetDistance));
        command.m_doc.ViewUserInterface.Add(m_to_slider.Slider);
        command.m_doc.ViewUserInterface.Add(m_to_slider.Grip);

        // Sliders start hidden and are revealed once a value is assigned to them.
        m_from_slider.Visible = false;
        m_to_slider.Visible = false;

        DisplayPipeline.DrawOverlay += OnPipeDraw;

      }

      public virtual double Base
      {
        get
        {
          // A hidden slider reads as the sentinel, which is how InitializeGeneratorLimits tells
          // that a value is unset.
          if (!m_from_slider.Visible)
            return GeneratorUninitialized;

          return m_from_slider.Value;
        }
        set
        {
          // Assigning the sentinel hides the slider and keeps its old value; any other value shows
          // the slider and sets it, widening its range if needed.
          if (value == GeneratorUninitialized)
          {
            m_from_slider.Visible = false;
            return;
          }

          if (!m_from_slider.Visible)
            m_from_slider.Visible = true;

          m_from_slider.Value = value;
        }
      }

      public virtual double Max
      {
        get
        {
          if (!m_to_slider.Visible)
            return GeneratorUninitialized;
          return m_to_slider.Value;
        }
        set
        {
          if (value == GeneratorUninitialized)
          {
            m_to_slider.Visible = false;
            return;
          }

          if (!m_to_slider.Visible)
            m_to_slider.Visible = true;

          m_to_slider.Value = value;
        }
      }

      public Point3d? FromTrackedLocation
      {
        get => m_from_slider.TrackingPoint;
        set => m_from_slider.TrackingPoint = value;
      }

      public Point3d? ToTrackedLocation
      {
        get => m_to_slider.TrackingPoint;
        set => m_to_slider.TrackingPoint = value;
      }


      IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

      public virtual void Reset() { }
      internal virtual void CopyFrom(Generator generator)
      {
        if (generator == null)
          return;

        // Copies CurrentPoint and, for both sliders, value, range, tracking point and visibility.
        // The to slider stays visible only if this generator uses it, so switching to uniform
        // hides it.
        CurrentPoint = generator.CurrentPoint;
        m_from_slider.Value = generator.m_from_slider.Value;
        m_from_slider.Range = generator.m_from_slider.Range;
        m_from_slider.TrackingPoint = generator.m_from_slider.TrackingPoint;
        m_from_slider.Visible = generator.m_from_slider.Visible;

        m_to_slider.Value = generator.m_to_slider.Value;
        m_to_slider.Range = generator.m_to_slider.Range;
        m_to_slider.TrackingPoint = generator.m_to_slider.TrackingPoint;
        m_to_slider.Visible = generator.m_to_slider.Visible && UsesTo;
      }

      public Point3d CurrentPoint { get; set; }
      public virtual bool LocationsAreMovable => false;
      public virtual LocalizeStringPair StartLocationOptionName => Localization.LocalizeCommandOptionName("MoveStart", 1329);

      public virtual LocalizeStringPair EndLocationOptionName => Localization.LocalizeCommandOptionName("MoveEnd", 1330);

      /// <summary>
      /// Preview for every overlay pass. When HideInput is off, source objects are drawn in the
      /// locked-object colour. Each entity's members are then drawn through CreateTransform with
      /// the next factor, in the selected-object colour. Nothing is drawn until anchors are ready.
      /// </summary>
      public virtual void Draw(RhinoDoc doc, DisplayPipeline p)
      {
        TransformEntityList entities = m_command.m_entities;
        if (entities == null || entities.Count == 0 || !entities.AnchorsReady)
          return;

        // Keep the count of the selection order generator in step with the entities being drawn.
        if (this is SelectionOrderGenerator selectionOrderGen)
          selectionOrderGen.Count = entities.Count;

        // A new enumerator per draw restarts the sequence, so with unchanged settings each redraw
        // gives entities the same factors the final pass in RunCommand will use.
        var iterator = this.GetEnumerator();

        // Draw the source objects when Hide Input is off.
        if (!m_command.m_hide_input_toggle.CurrentValue)
        {
          Color sourceColor = ApplicationSettings.AppearanceSettings.LockedObjectColor;
          p.PushObjectColor(sourceColor);
          try
          {
            foreach (TransformEntity pre in entities)
            {
              foreach (ObjRef objRef in pre.Members)
              {
                RhinoObject pre_object = objRef?.Object();
                if (pre_object is null)
                  continue;
                p.DrawObject(pre_object);
              }
            }
          }
          finally
          {
            p.PopObjectColor();
          }
        }

        foreach (TransformEntity entity in entities)
        {
          if (p.InterruptDrawing())
            return;

          CurrentPoint = entity.Anchor.Origin;
          // MoveNext comes before the drawability check, so a skipped entity still uses up its
          // factor and the following entities keep their place.
          iterator.MoveNext();

          var t = m_command.CreateTransform(m_command.m_NU_vector, entity.Anchor, iterator.Current);
          // Skip entities whose transform is invalid or singular.
          if (!IsDrawableTransform(t))
            continue;

          // The preview transform is combined with the pipeline's current model transform.
          Transform modelTransformedT = p.ModelTransform * t;
          p.PushObjectColor(ApplicationSettings.AppearanceSettings.SelectedObjectColor);

          foreach (ObjRef member_reference in entity.Members)
          {
            RhinoObject member_object = member_reference?.Object();
            if (member_object is null)
              continue;
            p.DrawObject(member_object, modelTransformedT);
          }

          p.PopObjectColor();
        }
      }

      private static bool IsDrawableTransform(Transform t)
      {
        // A near-zero determinant marks a transform that flattens geometry, e.g. a scale of 0
        // along an axis.
        return t.IsValid && Math.Abs(t.Determinant) > RhinoMath.ZeroTolerance;
      }

      /// <summary>
      /// OnDraw and DynamicDraw adapt Draw to other callback signatures; OnPipeDraw is the one
      /// subscribed to DrawOverlay.
      /// </summary>
      public void OnDraw(DrawEventArgs args) { Draw(args.RhinoDoc, args.Display); }
      public void OnPipeDraw(object sender, DrawEventArgs args) { Draw(args.RhinoDoc, args.Display); }
      [SuppressMessage("Style", "IDE0060:Remove unused parameter", Justification = "Used at least by other implementations of this type as well as required by the GetPoint.DynamicDraw's signature")]
      internal void DynamicDraw(object sender, GetPointDrawEventArgs e) { Draw(e.RhinoDoc, e.Display); }

      /// <summary>
      /// Unsubscribes from DrawOverlay and removes both sliders from the document's view UI; the
      /// null-conditional chain tolerates a missing command or document.
      /// </summary>
      protected virtual void Dispose(bool disposing)
      {
        if (!m_disposed)
        {
          if (disposing)
          {
            m_from_slider.Dispose();
            m_to_slider.Dispose();
            DisplayPipeline.DrawOverlay -= OnPipeDraw;
            m_command?.m_doc?.ViewUserInterface?.Remove(m_from_slider.Slider);
            m_command?.m_doc?.ViewUserInterface?.Remove(m_from_slider.Grip);
            m_command?.m_doc?.ViewUserInterface?.Remove(m_to_slider.Slider);
            m_command?.m_doc?.ViewUserInterface?.Remove(m_to_slider.Grip);
          }

          m_disposed = true;
        }
      }

      public void Dispose()
      {
        Dispose(disposing: true);
        GC.SuppressFinalize(this);
      }

      /// <summary>
      /// Puts the from slider on the first entity's anchor and the to slider on the last one's.
      /// With a single entity, the to slider goes 10 units along each axis from it; e.g. one anchor
      /// at (0, 0, 0) puts the to slider at (10, 10, 10).
      /// </summary>
      public virtual void UpdateTracking(TransformEntityList entities)
      {
        if (entities == null || entities.Count == 0 || !entities.AnchorsReady)
          return;

        m_from_slider.TrackingPoint = entities[0].Anchor.Origin;

        if (entities.Count > 1)
          m_to_slider.TrackingPoint = entities[entities.Count - 1].Anchor.Origin;
        else
          m_to_slider.TrackingPoint = entities[0].Anchor.Origin + new Point3d(SliderOffsetDistance, SliderOffsetDistance, SliderOffsetDistance);
      }

      [SuppressMessage("Style", "IDE0060:Remove unused parameter", Justification = "Required by the GetPoint.DynamicDraw's signature")]
      internal void MoveStartLocation(object sender, GetPointDrawEventArgs e)
      {
        // Goes through ConceptualSliderEntity.TrackingPoint, so the grip follows the cursor
        // together with the slider.
        m_from_slider.TrackingPoint = e.CurrentPoint;
      }

      [SuppressMessage("Style", "IDE0060:Remove unused parameter", Justification = "Required by the GetPoint.DynamicDraw's signature")]
      internal void MoveEndLocation(object sender, GetPointDrawEventArgs e)
      {
        m_to_slider.TrackingPoint = e.CurrentPoint;
      }
    }

    private class SameGenerator : Generator
    {
      public SameGenerator(WorkOnEachCommand command, Point3d location)
        : base(command, location) { }

      public override IEnumerator<double> GetEnumerator()
      {
        while (true)
          yield return Base;
      }
    }

    /// <summary>
    /// All generators that do not return a single value work with a Max property.
    /// </summary>
    [SuppressMessage("Design", "CA1034:Nested types should not be visible")]
    private abstract class WithMaxGenerator : Generator, IDisposable
    {
      /// <summary>
      /// Two-value generators: they prompt for a second factor and keep the to slider visible when
      /// copied.
      /// </summary>
      public override bool UsesTo => true;

      public WithMaxGenerator(WorkOnEachCommand command, Point3d locationFrom, Point3d locationTo)
        : base(command, locationTo) { }

      internal override void CopyFrom(Generator generator)
      {
        base.CopyFrom(generator);
        if (generator is WithMaxGenerator other)
          m_to_slider.Value = other.m_to_slider.Value;
      }

      protected override void Dispose(bool disposing)
      {
        base.Dispose(disposing);
      }
    }

    [SuppressMessage("Design", "CA1034:Nested types should not be visible")]
    private sealed class SelectionOrderGenerator : WithMaxGenerator
    {
      private int count;


      public SelectionOrderGenerator(WorkOnEachCommand command, Point3d from, Point3d to, int count)
        : base(command, from, to) => Count = count;

      public int Count
      {
        get => count;
        set => count = value;
      }

      /// <summary>
      /// Evenly spaced values from Base to Max over Count entities; e.g. Base 1, Max 2 and Count 5
      /// give 1, 1.25, 1.5, 1.75, 2. With a Count of 0 or 1, every entity gets Base.
      /// </summary>
      public override IEnumerator<double> GetEnumerator()
      {
        double step = Count > 1 ? (Max - Base) / (Count - 1) : 0;
        for (int i = 0; true; ++i)
        {
          yield return Base + step * i;
        }
      }

      internal override void CopyFrom(Generator generator)
      {
        base.CopyFrom(generator);
        if (generator is SelectionOrderGenerator other)
          Count = other.Count;
      }

      /// <summary>
      /// Adds each entity's 0-based index beside its anchor, on a short leader in screen space, in
      /// the crosshair colour.
      /// </summary>
      public override void Draw(RhinoDoc doc, DisplayPipeline p)
      {
        base.Draw(doc, p);

        if (m_from_slider == null || !m_from_slider.IsRegistered())
          return;

        if (m_to_slider.TrackingPoint == null || m_to_slider.TrackingPoint == Point3d.Unset)
          return;

        TransformEntityList entities = m_command.m_entities;
        if (entities == null || !entities.AnchorsReady)
          return;

        Color number_color = ApplicationSettings.AppearanceSettings.CrosshairColor;
        int overlay_text_height_dp = OverlayTextHeightInDevicePixels(p);
        // The anchor is copied before being transformed to screen coordinates.
        Transform worldToDisplay = p.Viewport.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);
        for (int i = 0; i < entities.Count; ++i)
        {
          Point3d origin = entities[i].Anchor.Origin;
          // Skip entities whose anchor is not visible in the viewport.
          if (!p.IsVisible(origin))
            continue;

          Point3d screenAnchor = origin;
          screenAnchor.Transform(worldToDisplay);
          DrawNumberAtTheEndOfALeaderFromScreenPoint(p, i.ToString(), screenAnchor, overlay_text_height_dp, number_color);
        }
      }
    }

    private const double OverlayTextHeightToCommandPromptTextHeight = 0.85;
    private const double SelectionOrderLeaderLegInLogicalPixels = 8.0;
    private const double SelectionOrderNumberGapAfterLeaderInLogicalPixels = 2.0;
    private const double RangeExpansionFactor = 0.5;
    private const double RangeContractionFactor = 0.25;
    private const float SliderGripRadiusInLogicalPixels = 6f;
    private const double ArrowGapToSliderGripInLogicalPixels = 2.0;
    private const double ArrowTipToGumballTipSizeMultiplier = 1.1;

    /// <summary>
    /// Divides the prompt font size setting by 10 into points, then counts 4/3 logical pixels per
    /// point on Windows and 1 elsewhere; e.g. 120 on Windows gives 12 points and 16 pixels.
    /// </summary>
    private static double CommandPromptTextHeightInLogicalPixels()
    {
      double promptHeightInPoints = ApplicationSettings.AppearanceSettings.CommandPromptFontSize / 10.0;
      double logicalPixelsPerPoint = HostUtils.RunningOnWindows ? 4.0 / 3.0 : 1.0;
      return promptHeightInPoints * logicalPixelsPerPoint;
    }

    /// <summary>
    /// Overlay text is 0.85 of the prompt height, rounded up; e.g. 16 gives 13.6, so 14.
    /// </summary>
    private static int OverlayTextHeightInLogicalPixels()
    {
      return (int)Math.Ceiling(CommandPromptTextHeightInLogicalPixels() * OverlayTextHeightToCommandPromptTextHeight);
    }

    /// <summary>
    /// Scaled by the pipeline's DPI factor and rounded; e.g. 14 at 1.5 gives 21.
    /// </summary>
    private static int OverlayTextHeightInDevicePixels(DisplayPipeline pipeline)
    {
      return (int)Math.Round(OverlayTextHeightInLogicalPixels() * pipeline.DpiScale);
    }

    /// <summary>
    /// Draws a leader line starting at the given screen anchor and a number just past its end.
    /// The leader and number gap are expressed in logical pixels and multiplied by
    /// <paramref name="pipeline"/>.DpiScale.
    /// </summary>
    private static void DrawNumberAtTheEndOfALeaderFromScreenPoint(DisplayPipeline pipeline, string number, Point3d screenAnchor, int textHeightInDevicePixels, Color color)
    {
      // The leader runs 8 logical pixels along +X and +Y in screen coordinates from the anchor,
      // and the number starts 2 pixels further. For example, at DPI scale 2 an anchor at (100, 50)
      // gets a line to (116, 66) and text at (120, 70).
      double dpiScale = pipeline.DpiScale;
      double leaderLeg = SelectionOrderLeaderLegInLogicalPixels * dpiScale;
      double numberGap = SelectionOrderNumberGapAfterLeaderInLogicalPixels * dpiScale;
      double x1 = screenAnchor.X + leaderLeg;
      double y1 = screenAnchor.Y + leaderLeg;
      double tx = x1 + numberGap;
      double ty = y1 + numberGap;
      var p0 = new System.Drawing.PointF((float)screenAnchor.X, (float)screenAnchor.Y);
      var p1 = new System.Drawing.PointF((float)x1, (float)y1);
      pipeline.Draw2dLine(p0, p1, color, (float)dpiScale);
      pipeline.Draw2dText(number, color, new Point2d(tx, ty), false, textHeightInDevicePixels);
    }

    /// <summary>
    /// Intersects the view's pick ray through the client point with the line and returns the point
    /// on the line closest to that ray; returns Unset when the intersection fails, e.g. for
    /// parallel lines.
    /// </summary>
    private static Point3d PointOnLineSeenAtClientPoint(RhinoViewport viewport, Line line, Point2d clientPoint)
    {
      if (!Intersection.LineLine(viewport.ClientToWorld(clientPoint), line, out double rayParameter, out double lineParameter))
        return Point3d.Unset;

      return line.PointAt(lineParameter);
    }

    [SuppressMessage("Design", "CA1034:Nested types should not be visible")]
    private sealed class RandomGenerator : WithMaxGenerator
    {
      public RandomGenerator(WorkOnEachCommand command, Point3d fromLocation, Point3d toLocation, int seed)
        : base(command, fromLocation, toLocation) => Seed = seed;

      public int Seed { get; set; }

      /// <summary>
      /// Values between Base and Max come from a Random seeded with Seed and created anew for each
      /// enumerator, so one seed gives the same series in preview and result; e.g. a draw of 0.5
      /// with Base 1 and Max 3 gives 2.
      /// </summary>
      public override IEnumerator<double> GetEnumerator()
      {
        var random = new Random(Seed);
        while (true)
        {
          yield return Base + (random.NextDouble() * (Max - Base));
        }
      }
    }

    [SuppressMessage("Design", "CA1034:Nested types should not be visible")]
    private sealed class GradientGenerator : WithMaxGenerator, IDisposable
    {
      public override bool LocationsAreMovable => true;
      public override LocalizeStringPair StartLocationOptionName => Localization.LocalizeCommandOptionName("MoveGradientStart", 1331);
      public override LocalizeStringPair EndLocationOptionName => Localization.LocalizeCommandOptionName("MoveGradientEnd", 1332);
      public GradientGenerator(WorkOnEachCommand command, Point3d from, Point3d to)
        : base(command, from, to) { }

      public override IEnumerator<double> GetEnumerator()
      {
        // The line between the two tracking points is fixed once per enumerator, that is, once per
        // draw or final pass.
        var line = new Line(m_from_slider.TrackingPoint.Value, m_to_slider.TrackingPoint.Value);
        while (true)
        {
          // Projects the current anchor onto the line and clamps to 0 to 1, so anchors past either
          // end get that end's value; e.g. from value 1, to value 3 and t = 0.25 give 0.75 + 0.75
          // = 1.5.
          double t = line.ClosestParameter(CurrentPoint);
          if (t < 0)
            t = 0;
          if (t > 1)
            t = 1;
          double factor = ((m_from_slider.Value * (1 - t)) + (m_to_slider.Value * t));
          yield return factor;
        }
      }

      /// <summary>
      /// Draws the arrow from the start to the end location on top of the base preview.
      /// </summary>
      public override void Draw(RhinoDoc doc, DisplayPipeline p)
      {
        base.Draw(doc, p);

        if (m_disposed)
          return;

        if (m_from_slider == null || !m_from_slider.IsRegistered())
          return;

        if (m_to_slider.TrackingPoint == null || m_to_slider.TrackingPoint == Point3d.Unset)
          return;

        DrawArrowBetweenTheEdgesOfTwoSliderGrips(p, m_from_slider.TrackingPoint.Value, m_to_slider.TrackingPoint.Value, ApplicationSettings.AppearanceSettings.CrosshairColor);
      }
    }

    /// <summary>
    /// Draws an arrow between the rims of the from/to slider grips. The line starts and ends
    /// a fixed distance past each grip's edge so it doesn't sit on top of the grips, and the tip
    /// dimensions reuse the gumball's tip length and tip width.
    /// </summary>
    private static void DrawArrowBetweenTheEdgesOfTwoSliderGrips(DisplayPipeline pipeline, Point3d from, Point3d to, Color color)
    {
      // Works in client pixels and maps the result back onto the world line. The shaft starts 8
      // pixels times the DPI scale past the from grip, and the tip apex stops the same distance
      // short of the to grip. Tip length and width are the gumball's values times 1.1 and the DPI
      // scale.
      var viewport = pipeline.Viewport;
      double dpiScale = pipeline.DpiScale;

      double gripGap = 8.0 * dpiScale;
      double tipLengthInClientPixels = ApplicationSettings.GumballSettings.TipLength * ArrowTipToGumballTipSizeMultiplier * dpiScale;
      double tipWidthAtScreen = ApplicationSettings.GumballSettings.TipWidth * ArrowTipToGumballTipSizeMultiplier * dpiScale;

      Point2d fromInClient = viewport.WorldToClient(from);
      Point2d toInClient = viewport.WorldToClient(to);
      Vector2d axisInClient = toInClient - fromInClient;
      double windowDistance = axisInClient.Length;

      double grippedSpan = gripGap * 2.0 + tipLengthInClientPixels;
      // Nothing is drawn when the grips are too close on screen; e.g. at DPI scale 1 with a scaled
      // tip length of 20, they must be more than 8 + 8 + 20 = 36 pixels apart.
      if (windowDistance <= grippedSpan)
        return;

      Vector2d direction = axisInClient / windowDistance;
      Line axisInWorld = new Line(from, to);

      double tipPlacementOffset = gripGap + tipLengthInClientPixels;
      // Each pixel offset is turned back into a world point on the from-to line through the view
      // ray, so the arrow stays on the 3D line in perspective views.
      Point3d lineStart = PointOnLineSeenAtClientPoint(viewport, axisInWorld, fromInClient + direction * gripGap);
      Point3d tipApex = PointOnLineSeenAtClientPoint(viewport, axisInWorld, toInClient - direction * gripGap);
      Point3d tipBack = PointOnLineSeenAtClientPoint(viewport, axisInWorld, toInClient - direction * tipPlacementOffset);
      if (!lineStart.IsValid || !tipApex.IsValid || !tipBack.IsValid)
        return;

      viewport.GetCameraFrame(out Plane cameraFrame);

      // The tip spreads perpendicular to both the line and the camera direction, so it faces the
      // viewer; a line pointing straight at the camera gives a zero vector and nothing is drawn.
      Vector3d tipWidthDirection = Vector3d.CrossProduct(axisInWorld.Direction, cameraFrame.ZAxis);
      if (!tipWidthDirection.Unitize())
        return;

      if (!viewport.GetWorldToScreenScale(tipBack, out double pixelsPerWorldUnit) || !(pixelsPerWorldUnit > 0.0))
        return;

      // The screen width is turned into world units at the tip's depth, so the tip keeps the same
      // on-screen width at any zoom.
      double worldTipWidth = tipWidthAtScreen / pixelsPerWorldUnit;
      tipWidthDirection *= worldTipWidth;

      pipeline.DrawLine(lineStart, tipBack, color);
      pipeline.DrawPolygon(new[] { tipApex, tipBack + tipWidthDirection, tipBack - tipWidthDirection }, color, true);
    }

    [SuppressMessage("Design", "CA1034:Nested types should not be visible")]
    private sealed class AttractorGenerator : WithMaxGenerator, IDisposable
    {
      public override bool LocationsAreMovable => true;
      public override LocalizeStringPair StartLocationOptionName => Localization.LocalizeCommandOptionName("MoveAttractorStart", 3997);
      public override LocalizeStringPair EndLocationOptionName => Localization.LocalizeCommandOptionName("MoveAttractorEnd", 3998);

      public AttractorGenerator(WorkOnEachCommand command, Point3d from, Point3d to)
        : base(command, from, to) { }

      /// <summary>
      /// The distance from the start location, as a fraction of the start-to-end distance, is fed
      /// to g_fall_off, whose Y blends the from value toward the to value. Past the end distance
      /// the to value applies, and coincident locations use a parameter of 1.
      /// </summary>
      public override IEnumerator<double> GetEnumerator()
      {
        while (true)
        {
          double distanceFromCenterToCurrent = ((Point3d)m_from_slider.TrackingPoint).DistanceTo(CurrentPoint);
          double distanceFromCenterToBorder = ((Point3d)m_to_slider.TrackingPoint).DistanceTo((Point3d)m_from_slider.TrackingPoint);
          double paramDistanceToFallOffCurve = distanceFromCenterToBorder != 0 ? distanceFromCenterToCurrent / distanceFromCenterToBorder : 1.0;

          double factor = 0;

          if (paramDistanceToFallOffCurve < 0)
            factor = 0;
          else if (paramDistanceToFallOffCurve > 1)
            factor = 1;
          else
            factor = g_fall_off.PointAt(paramDistanceToFallOffCurve).Y;

          // e.g. from value 1, to value 3 and a fall-off of 0.5 give 0.5 + 1.5 = 2.
          double final_factor = ((1 - factor) * m_from_slider.Value) + (factor * m_to_slider.Value);

          yield return final_factor;
        }
      }

      /// <summary>
      /// Shows the attractor's reach as three circles around the start location, with a radius
      /// equal to the start-to-end distance, plus the arrow between the locations.
      /// </summary>
      public override void Draw(RhinoDoc doc, DisplayPipeline p)
      {
        base.Draw(doc, p);

        if (m_disposed)
          return;

        if (m_from_slider == null || !m_from_slider.IsRegistered())
          return;

        if (m_to_slider.TrackingPoint == null || m_to_slider.TrackingPoint == Point3d.Unset)
          return;

        Plane curveDisplayCPlane = GetCPlane(doc);
        curveDisplayCPlane.Origin = (Point3d)m_from_slider.TrackingPoint;

        double sphereRadius = ((Point3d)m_from_slider.TrackingPoint).DistanceTo(m_to_slider.TrackingPoint.Value);
        Color attractorColor = ApplicationSettings.AppearanceSettings.CrosshairColor;

        Circle g_circle = new Circle(curveDisplayCPlane, sphereRadius);
        p.DrawCircle(g_circle, attractorColor);

        var g_circleDisplayCPlane = curveDisplayCPlane;

        (g_circleDisplayCPlane.ZAxis, g_circleDisplayCPlane.YAxis) = (g_circleDisplayCPlane.YAxis, g_circleDisplayCPlane.ZAxis);

        // Swapping Z and Y puts the second circle in the construction plane's X and Z directions;
        // the next swap puts the third circle in its Y and Z directions.
        g_circle.Plane = g_circleDisplayCPlane;

        p.DrawCircle(g_circle, attractorColor);

        (g_circleDisplayCPlane.ZAxis, g_circleDisplayCPlane.XAxis) = (g_circleDisplayCPlane.XAxis, g_circleDisplayCPlane.ZAxis);

        g_circle.Plane = g_circleDisplayCPlane;

        p.DrawCircle(g_circle, attractorColor);

        DrawArrowBetweenTheEdgesOfTwoSliderGrips(p, (Point3d)m_from_slider.TrackingPoint, ((Point3d)m_to_slider.TrackingPoint), attractorColor);
      }

      /// <summary>
      /// Cubic from (0, 0) to (1, 1) with flat tangents at both ends, so the blend eases out of the
      /// start value and into the end value; only Y is read.
      /// </summary>
      private static NurbsCurve g_fall_off =
          NurbsCurve.Create(
        periodic: false,
        degree: 3,
        points: new[]
        {
        new Point3d(0.00, 0.00, 0),
        new Point3d(0.50, 0.00, 0),
        new Point3d(0.50, 1.00, 0),
        new Point3d(1.00, 1.00, 0)
        });
    }


    /// <summary>
    /// Hidden test command: puts one slider at a picked point, sets it to 50 and keeps it until the
    /// next prompt ends. Leaving the using block disposes the slider, which unregisters it.
    /// </summary>
    [SuppressMessage("Design", "CA1034:Nested types should not be visible")]
    [CommandStyle(Style.Hidden)]
    public class TestUISlider : Command
    {
      public override string EnglishName => "TestUISlider";

      protected override Result RunCommand(RhinoDoc doc, RunMode mode)
      {
        var getPoint = new GetPoint();
        getPoint.SetCommandPrompt("Select point to track");
        getPoint.AcceptNothing(false);
        getPoint.Get();
        if (getPoint.CommandResult() != Result.Success)
          return getPoint.CommandResult();

        Point3d loc = getPoint.Point();

        getPoint.Dispose();

        using (var from_slider = new ConceptualSliderEntity(loc))
        {

          from_slider.RegisterForAllDocuments();

          from_slider.Value = 50;

          var goOption = new GetOption();

          goOption.SetCommandPrompt("Use slider to change value, or press Enter to finish");

          goOption.AcceptNothing(true);

          goOption.Get();
        }

        return Result.Success;
      }
    }

    /// <summary>
    /// Turns the grip's protected mouse and draw overrides into events, each raised before the base
    /// handling.
    /// </summary>
    internal class GripUserInterfaceObjectWithEvents : GripUserInterfaceObject
    {
      public GripUserInterfaceObjectWithEvents(Point3d location)
        : base(location) { }

      public event EventHandler<MouseState> MouseDown;
      public event EventHandler<MouseState> MouseUp;
      public event EventHandler<MouseState> MouseMove;
      public event EventHandler<DrawEventArgs> Drawing;

      protected override void OnMouseDown(MouseState mouse)
      {
        MouseDown?.Invoke(this, mouse);
        base.OnMouseDown(mouse);
      }

      protected override void OnMouseUp(MouseState mouse)
      {
        MouseUp?.Invoke(this, mouse);
        base.OnMouseUp(mouse);
      }

      protected override void OnMouseMove(MouseState mouse)
      {
        MouseMove?.Invoke(this, mouse);
        base.OnMouseMove(mouse);
      }
      protected override void OnDraw(DrawEventArgs args)
      {
        Drawing?.Invoke(this, args);
        base.OnDraw(args);
      }
    }

    /// <summary>
    /// Same pattern for the slider's double-click and draw; Dispose here only unregisters.
    /// </summary>
    internal class UserInterfaceSliderWithEvents : UserInterfaceSlider
    {
      public event EventHandler<MouseState> MouseDoubleClicked;
      public event EventHandler<DrawEventArgs> Drawing;

      protected override void OnMouseDoubleClick(MouseState mouse)
      {
        MouseDoubleClicked?.Invoke(this, mouse);
        base.OnMouseDoubleClick(mouse);
      }

      protected override void OnDraw(DrawEventArgs args)
      {
        Drawing?.Invoke(this, args);
        base.OnDraw(args);
      }

      internal void Dispose()
      {
        Unregister();
      }
    }

    /// <summary>
    /// Pairs a view slider with a spherical grip at the same tracking point. Dragging the grip
    /// moves the slider's tracking point, and double-clicking the slider lets the user type a
    /// value. Both are registered together, at construction for a real location or later when
    /// shown.
    /// </summary>
    [SuppressMessage("Design", "CA1034:Nested types should not be visible")]
    public class ConceptualSliderEntity : IDisposable
    {
      private const double RangeExpansionFactor = 0.5;
      private const double RangeContractionFactor = 0.25;
      private readonly UserInterfaceSliderWithEvents m_slider;
      private readonly GripUserInterfaceObjectWithEvents m_grip;
      private bool m_disposed;
      private bool m_registered;

      public ConceptualSliderEntity(Point3d? location)
      {
        m_slider = new UserInterfaceSliderWithEvents();

        m_slider.TrackingPoint = location;

        // Bound to the active view, aligned to the top left with an offset of (0, 10), and
        // accepting values past the range end.
        m_slider.BoundToActiveView = true;
        m_slider.AllowValueAfterRangeEnd = true;
        m_slider.HorizontalAlignment = ControlHorizontalAlignment.Left;
        m_slider.VerticalAlignment = ControlVerticalAlignment.Top;
        m_slider.Location = new System.Drawing.PointF(0, (float)SliderOffsetDistance);

        m_slider.MouseDoubleClicked += OnMouseDoubleClick;
        m_slider.Drawing += OnDraw;

        m_grip = new GripUserInterfaceObjectWithEvents(location ?? Point3d.Unset);
        m_grip.BoundToActiveView = true;
        m_grip.GripRadius = SliderGripRadiusInLogicalPixels;
        m_grip.GripShape = GripUserInterfaceObjectShape.Sphere;

        m_grip.MouseDown += OnGripMouseDown;
        m_grip.MouseUp += OnGripMouseUp;
        m_grip.MouseMove += OnGripMouseMove;
        m_grip.Drawing += OnGripDraw;

        if (!m_registered)
        {
          var tp = location;
          // Registers only for a real location; a null or Unset one waits until the entity is
          // shown or RegisterForAllDocuments is called.
          if (tp != null && tp != Point3d.Unset)
          {
            m_slider.RegisterForAllDocuments();
            m_grip.RegisterForAllDocuments();
            m_registered = true;
          }
        }
      }

      public Point3d? TrackingPoint
      {
        get => m_slider.TrackingPoint;
        set
        {
          m_slider.TrackingPoint = value;
          // A null or Unset value changes only the slider; the grip stays where it was.
          if (value != null && value != Point3d.Unset)
          {
            m_grip.GripLocation = (Point3d)value;
          }
        }
      }

      public double Value
      {
        get => m_slider.Value;
        set
        {
          // Out-of-range values widen the range first; e.g. a range of 0 to 1 with value 3 becomes
          // 0 to 3.
          if (!Range.IncludesParameter(value))
          {
            double newMin = Math.Min(Range.Min, value);
            double newMax = Math.Max(Range.Max, value);
            m_slider.Range = new Interval(newMin, newMax);
          }
          m_slider.Value = value;
        }
      }

      public Interval Range
      {
        get => m_slider.Range;
        set
        {
          // A new range that excludes the current value is grown to include it; e.g. setting 0 to
          // 1 while the value is 5 gives 0 to 5.
          if (m_slider.Range != value)
          {
            Interval newRange = value;
            if (!newRange.IncludesParameter(m_slider.Value))
            {
              newRange.Grow(Slider.Value);
            }
            m_slider.Range = newRange;
          }
        }
      }

      public bool Visible
      {
        get => m_slider.Visible;
        set
        {
          // Showing registers both parts if needed; hiding leaves them registered.
          if (value == true && !m_registered)
          {
            m_slider.RegisterForAllDocuments();
            m_grip.RegisterForAllDocuments();
            m_registered = true;
          }
          m_slider.Visible = value;
          m_grip.Visible = value;
        }
      }

      internal UserInterfaceSliderWithEvents Slider => m_slider;

      internal GripUserInterfaceObjectWithEvents Grip => m_grip;

      public void RegisterForAllDocuments()
      {
        if (!m_registered)
        {
          m_slider.RegisterForAllDocuments();
          m_grip.RegisterForAllDocuments();
          m_registered = true;
        }
      }

      public void Unregister()
      {
        if (m_registered)
        {
          m_slider.Unregister();
          m_grip.Unregister();
          m_registered = false;
        }
      }

      public bool IsRegistered() => m_slider.IsRegistered;

      /// <summary>
      /// Opens a text box over the slider, filled with its formatted value. Enter with a number
      /// that parses sets Value, widening the range if needed. It then redraws the view found by
      /// its serial number, skipping the redraw if that view no longer exists.
      /// </summary>
      private void OnMouseDoubleClick(object sender, MouseState mouse)
      {
        var slider = sender as UserInterfaceSlider;
        System.Drawing.RectangleF scr_position = slider.ComputedRectangle(mouse.View, true);
        var main_window = RhinoEtoApp.MainWindowForDocument(mouse.View.Document);
        var tb = new DoubleClickTextBox(main_window, mouse.View.ActiveViewport, scr_position);
        tb.Text = slider.ValueAsFormattedString();
        uint viewSN = mouse.View.RuntimeSerialNumber;
        tb.Closing += (s, e) =>
        {
          if ((tb.ClosedWithEnter))
          {
            if (double.TryParse(tb.Text, out var result))
            {
              Value = result;
              RhinoView view = RhinoView.FromRuntimeSerialNumber(viewSN);
              if (view is object)
                view.Redraw();
            }
          }
        };
        tb.Show();
      }

      [SuppressMessage("Style", "IDE0060:Remove unused parameter", Justification = "Used at least by other implementations of this type as well as required by this property's setter")]
      private void OnDraw(object sender, DrawEventArgs args)
      {
      }

      [SuppressMessage("Style", "IDE0060:Remove unused parameter", Justification = "Required by grip's delegate signature")]
      private void OnGripMouseDown(object sender, MouseState mouse)
      {
      }

      [SuppressMessage("Style", "IDE0060:Remove unused parameter", Justification = "Required by grip's delegate signature")]
      private void OnGripMouseUp(object sender, MouseState mouse)
      {
        // Leva a posição do grip de volta para o slider e atualiza os valores relacionados
        SyncSliderFromGrip();
        mouse.View?.Redraw();
      }

      [SuppressMessage("Style", "IDE0060:Remove unused parameter", Justification = "Required by grip's delegate signature")]
      private void OnGripMouseMove(object sender, MouseState mouse)
      {
        // Unificar os controles: move o grip e sincroniza o slider
        SyncSliderFromGrip();
        mouse.View?.Redraw();
      }

      /// <summary>
      /// Writes the slider's tracking point directly rather than through TrackingPoint, whose
      /// setter would push the location back to the grip; Unset grip locations are ignored.
      /// </summary>
      private void SyncSliderFromGrip()
      {
        var gripLocation = m_grip.GripLocation;
        if (gripLocation != Point3d.Unset)
        {
          m_slider.TrackingPoint = gripLocation;
        }
      }

      [SuppressMessage("Style", "IDE0060:Remove unused parameter", Justification = "Required by grip's delegate signature")]
      private void OnGripDraw(object sender, DrawEventArgs args)
      {
      }

      /// <summary>
      /// Detaches every handler, unregisters the slider and grip if they are registered, and
      /// disposes the slider; later calls do nothing.
      /// </summary>
      protected virtual void Dispose(bool disposing)
      {
        if (m_disposed)
          return;

        if (disposing)
        {
          if (m_slider != null)
          {
            m_slider.MouseDoubleClicked -= OnMouseDoubleClick;
            m_slider.Drawing -= OnDraw;
            // m_registered stays set here, so the grip check below still reads it as true.
            if (m_registered)
            {
              m_slider.Unregister();
            }
            m_slider.Dispose();
          }

          if (m_grip != null)
          {
            m_grip.MouseDown -= OnGripMouseDown;
            m_grip.MouseUp -= OnGripMouseUp;
            m_grip.MouseMove -= OnGripMouseMove;
            m_grip.Drawing -= OnGripDraw;
            if (m_registered)
            {
              m_grip.Unregister();
              m_registered = false;
            }
          }
        }

        m_disposed = true;
      }

      public void Dispose()
      {
        Dispose(disposing: true);
        GC.SuppressFinalize(this);
      }
    }
  }
}
