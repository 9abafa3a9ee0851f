using System;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using Rhino.Collections;
using Rhino.UI;

namespace Commands.Commands
{
  [CommandStyle(Style.Hidden)]
  public class AlignGripsCommand : Command
  {
    /// <summary>
    /// A hidden, test-named command; its name is not localized.
    /// </summary>
    public override string EnglishName => "TestAlignControlPoints";

    /// <summary>
    /// The last alignment choice that finished with success; it becomes the default next time.
    /// </summary>
    int m_align_index;

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Select grip objects
      GetObject go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select control points to align", 443));
      go.GeometryFilter = ObjectType.Grip;
      go.SubObjectSelect = false;
      // At least one grip, no upper limit.
      go.GetMultiple(1, 0);
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      LocalizeStringPair[] align_options = new LocalizeStringPair[]
      {
        Localization.LocalizeCommandOptionValue("Curve", 294),
        Localization.LocalizeCommandOptionValue("Line", 598),
        Localization.LocalizeCommandOptionValue("Plane", 599),
      };
      // Clamped so a stored index outside the three options cannot select a missing entry.
      int align_option_index = RhinoMath.Clamp(m_align_index, 0, align_options.Length - 1);

      GetOption get_method = new GetOption();
      get_method.SetCommandPrompt(Localization.LocalizeString("Set alignment mode. Press Enter to accept", 1125));
      get_method.AcceptNothing(true);
      GetResult res;
      // Each chosen option updates the index and asks again; only Enter (Nothing) proceeds,
      // anything else cancels.
      while (true)
      {
        get_method.ClearCommandOptions();
        get_method.AddOptionList(Localization.LocalizeCommandOptionName("Align", 1175), align_options, align_option_index);
        res = get_method.Get();

        if (res != GetResult.Option)
          break;
        
        CommandLineOption option = get_method.Option();
        if (null == option)
          return Result.Failure;

        align_option_index = option.CurrentListOptionIndex;
      }

      if (res != GetResult.Nothing)
        return Result.Cancel;

      Result rc;
      // Index 0 is Curve, 1 is Line, and every other value is Plane.
      if (0 == align_option_index)
        rc = AlignGripsToCurve(doc, go);
      else if (1 == align_option_index)
        rc = AlignGripsToLine(doc, go);
      else
        rc = AlignGripsToPlane(doc, go);

      // Failed or cancelled alignments keep the previous default.
      if (rc == Result.Success)
        m_align_index = align_option_index;

      return rc;
    }

    Result AlignGripsToLine(RhinoDoc doc, GetObject go)
    {
      if (null == doc || null == go)
        return Result.Failure;

      // Select line for aligning
      GetLine gl = new GetLine();
      // All line input variations are enabled.
      gl.EnableAllVariations(true);
      var rc = gl.Get(out Line line);
      if (rc != Result.Success)
        return rc;

      using (TransformObjectList o = new TransformObjectList())
      {
        // Collect all grip objects sharing the same owner objects: 
        // iterate over all selected grip objects and then over all the non selected siblings (not in the selected objects list)
        o.AddObjects(go, true); // Automatically selected all non selected grip siblings
        foreach (GripObject grip in o.GripArray())
        {
          // Grips are projected from their original location onto the infinite line (false means
          // not limited to the segment).
          Point3d closest_point = line.ClosestPoint(grip.OriginalLocation, false);
          if (closest_point.IsValid)
            grip.Move(closest_point);
        }
        foreach (RhinoObject owner in o.GripOwnerArray())
        {
          // Owners rebuild their geometry from the moved grips; this must follow all moves.
          doc.Objects.GripUpdate(owner, true); // grip geometry has changed, update grip locations
        }
        doc.Views.Redraw();
      }
      return Result.Success;
    }

    Result AlignGripsToCurve(RhinoDoc doc, GetObject go)
    {
      if (null == doc || null == go)
        return Result.Failure;

      // Select curve for aligning
      GetObject get_object = new GetObject();
      get_object.SetCommandPrompt(Localization.LocalizeString("Select alignment curve", 1126));
      get_object.GeometryFilter = ObjectType.Curve;
      get_object.SubObjectSelect = true;
      // Only post-selection, keeping the selected grips chosen.
      get_object.EnablePreSelect(false, true);
      get_object.DeselectAllBeforePostSelect = false;
      get_object.Get();
      if (get_object.CommandResult() != Result.Success)
        return get_object.CommandResult();

      // A curve from a subobject pick can be an edge; non-curve results fail.
      Curve crv = get_object.Object(0).Curve();
      if (null == crv)
        return Result.Failure;

      using (TransformObjectList o = new TransformObjectList())
      {
        // Collect all grip objects sharing the same owner objects: 
        // iterate over all selected grip objects and then over all the non selected siblings (not in the selected objects list)
        o.AddObjects(go, true); // Automatically selected all non selected grip siblings
        foreach (GripObject grip in o.GripArray())
        {
          // Grips whose closest point cannot be found stay where they are.
          if (crv.ClosestPoint(grip.OriginalLocation, out double t))
          {
            var pt = crv.PointAt(t);
            if (pt.IsValid)
              grip.Move(pt);
          }
        }
        foreach (RhinoObject owner in o.GripOwnerArray())
        {
          doc.Objects.GripUpdate(owner, true); // grip geometry has changed, update grip locations
        }
        doc.Views.Redraw();
      }
      return Result.Success;
    }

    Result AlignGripsToPlane(RhinoDoc doc, GetObject go)
    {
      if (null == doc || null == go)
        return Result.Failure;

      var rc = RhinoGet.GetPlane(out Plane plane);
      if (rc != Result.Success)
        return rc;

      using (TransformObjectList o = new TransformObjectList())
      {
        // Collect all grip objects sharing the same owner objects: 
        // iterate over all selected grip objects and then over all the non selected siblings (not in the selected objects list)
        o.AddObjects(go, true); // Automatically selected all non selected grip siblings
        foreach (GripObject grip in o.GripArray())
        {
          // Projects each grip perpendicular onto the plane.
          Point3d closest_point = plane.ClosestPoint(grip.OriginalLocation);
          if (closest_point.IsValid)
            grip.Move(closest_point);
        }
        foreach (RhinoObject owner in o.GripOwnerArray())
        {
          doc.Objects.GripUpdate(owner, true); // grip geometry has changed, update grip locations
        }
        doc.Views.Redraw();
      }
      return Result.Success;
    }
  }
}
