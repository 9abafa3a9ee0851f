/*
 * Places an area annotation for a picked closed curve, hatch, surface, polysurface, mesh or SubD,
 * as text or as a leader, whose content is an Area text-field formula that refers to the object's
 * id and, when a sub-object was picked, its component type and index. The selection prompt loops
 * so toggling the Text/Leader option re-prompts, and the chosen mode is saved in the command
 * settings at the end. A leader can carry a history record holding its picked point on the object
 * and any detail view it was picked through; ReplayHistory reads that record to move the leader's
 * origin to the updated point, mapped to page space when a detail view was stored.
 */
using System;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.UI;
using System.Collections.Generic;

namespace Commands.Commands
{
  [System.Runtime.InteropServices.Guid("97a54e2f-0a96-3d61-8f97-447ad8e700df")]
  public class DimAreaCommand : Command
  {
    public override string EnglishName { get { return LOC.COMMANDNAME("DimArea"); } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Result rc = Result.Failure;
      bool bMakeLeader = Settings.GetBool("MakeLeader", true);
      while (true)
      {
        GetObject go = new GetObject();
        go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select closed curve, hatch, surface, polysurface, mesh, or SubD", 1976));
        OptionToggle lead = new OptionToggle(bMakeLeader, Rhino.UI.Localization.LocalizeCommandOptionValue("Text", 1129), Rhino.UI.Localization.LocalizeCommandOptionValue("Leader", 1173));
        int lead_op = go.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("Type", 1028), ref lead);
        go.GeometryFilter = ObjectType.Curve | ObjectType.Hatch | ObjectType.Surface | ObjectType.Brep | ObjectType.Mesh;
        go.GeometryAttributeFilter = GeometryAttributeFilter.ClosedCurve;
        go.InactiveDetailPickEnabled = true;
        go.LockedObjectSelect = true;

        GetResult get_rc = go.Get();

        // Selecting the Text/Leader toggle stores its value and restarts the prompt; any other
        // option also restarts it.
        if (get_rc == GetResult.Option)
        {
          if (lead_op == go.Option().Index)
          {
            bMakeLeader = lead.CurrentValue;
            continue;
          }
          continue;
        }
        if (get_rc == GetResult.Object)
        {
          using (ObjRef obj_ref = go.Object(0))
          {
            if (obj_ref != null)
            {
              Guid obj_id = obj_ref.ObjectId;
              // An empty object id clears the selection and prompts again.
              if (obj_id == Guid.Empty)
              {
                doc.Objects.UnselectAll();
                doc.Views.Redraw();
                continue;
              }
              ComponentIndex ci = obj_ref.GeometryComponentIndex;
              // The formula references the whole object; when a component such as one face of a
              // polysurface was picked, the type and index are appended after a colon, as in
              // id:type,index.
              string txt = string.Format("%<Area(\"{0}\")>%", obj_id);
              if (!ci.IsUnset())
                txt = string.Format("%<Area(\"{0}:{1},{2}\")>%", obj_id, (int)ci.ComponentIndexType, ci.Index);

              Plane plane = new Plane(Plane.WorldXY);
              DimensionStyle dim_style = doc.DimStyles.Current;
              if (bMakeLeader)
              {
                // create a leader
                List<Point3d> leader_points = new List<Point3d>();
                GetNC leader_getter = new GetNC();
                ObjRef uvobref = null;
                // The leader getter fills in the plane, the leader points and the object reference
                // the first point was picked on; a failed get or fewer than two points ends the
                // command with rc as it stands.
                rc = leader_getter.GetCurve(ref plane, ref leader_points, ref uvobref, doc, mode);
                if (rc != Result.Success || leader_points.Count <= 1)
                  break;
                Leader leader = Leader.Create(txt, plane, dim_style, leader_points.ToArray());

                // Add leader to document
                bool old = HistorySettings.RecordingEnabled;
                // History recording is switched on only for the AddLeader call and restored to its
                // earlier value afterward.
                if (!old)
                  HistorySettings.RecordingEnabled = true;

                // We want to be able to update a leader when they pick
                HistoryRecord history = null;
                if (null != uvobref)
                {
                  // Version 1 and keys 100, 200 and 201 must match what ReplayHistory reads; if
                  // the point cannot be stored, the leader is added without history.
                  history = new HistoryRecord(this, 1);
                  if (!history.SetPoint3dOnObject(100, uvobref, leader_points[0]))
                    history = null;
                  else
                  {
                    // Record detail page number here so the replay knows
                    // which detail view to try and do its transform for
                    uint detail_serial_number = uvobref.SelectionViewDetailSerialNumber();
                    if (0 < detail_serial_number)
                    {
                      RhinoObject detail_object = doc.Objects.Find(detail_serial_number);
                      if (null != detail_object)
                      {
                        // Store objref and model id for the detail object so we
                        // can track it
                        ObjRef detail_objref = new ObjRef(detail_object);
                        history.SetObjRef(200, detail_objref);
                        history.SetGuid(201, detail_object.Id);
                      }
                    }
                  }
                }

                doc.Objects.AddLeader(leader, null, history, false);

                HistorySettings.RecordingEnabled = old;
                rc = Result.Success;
                break;
              }
              else
              {
                // The text is created on the world XY plane, and only its origin is moved to the
                // picked point; cancelling the point adds no text and returns that result.
                TextEntity te = TextEntity.Create(txt, Plane.WorldXY, dim_style, false, 0, 0);
                GetPoint get_point = new GetPoint();
                get_point.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Text position", 1118));
                get_point.Get();
                rc = get_point.CommandResult();
                if (rc == Result.Success)
                {
                  plane.Origin = get_point.Point();
                  te.Plane = plane;
                  doc.Objects.AddText(te, null);
                }
                break;
              }
            }
            // A null object reference returns to the selection prompt.
            continue;
          }
        }
        // Any other get result, such as a cancel, ends the command with the getter's result.
        rc = go.CommandResult();
        break;
      }
      doc.Views.Redraw();

      Settings.SetBool("MakeLeader", bMakeLeader);

      return rc;
    }

    /// <summary>
    /// Rejects records whose version is not 1 or that have no valid point under key 100.
    /// </summary>
    protected override bool ReplayHistory(ReplayHistoryData replay)
    {
      int history_version = replay.HistoryVersion;
      if (1 != history_version)
        return false;

      Point3d location = Point3d.Unset;
      if (!replay.TryGetPoint3dOnObject(100, out location))
        return false;

      if (Point3d.Unset == location)
        return false;

      // Take into account the fact that the page view plane may be in a
      // different plane than the model geometry on replay
      Guid detail_id = Guid.Empty;
      replay.TryGetGuid(201, out detail_id);
      // When a detail id was stored and still resolves to a detail, the model-space point is
      // carried into page space by the detail's world-to-page transform.
      if (Guid.Empty != detail_id)
      {
        DetailViewObject detail_object = replay.Document.Objects.Find(detail_id) as DetailViewObject;
        if (null != detail_object)
        {
          Transform xform = detail_object.WorldToPageTransform;
          location.Transform(xform);
        }
      }

      LeaderObject leader_object = replay.Results[0].ExistingObject as LeaderObject;
      if (null == leader_object)
        return false;
      Leader leader = leader_object.Geometry as Leader;
      // Only the plane's origin is replaced, so the leader keeps its orientation while following
      // the updated point.
      Plane plane = leader.Plane;
      plane.Origin = location;
      leader.Plane = plane;
      replay.Results[0].UpdateToLeader(leader, null);
      return true;
    }
  }
}
