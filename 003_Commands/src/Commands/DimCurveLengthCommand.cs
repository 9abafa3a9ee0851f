/*
 * Prompts for a curve, lets the user choose text or leader output, and adds an annotation whose
 * text is a CurveLength field expression that names the picked curve's id, plus its component
 * index when one is set. The selection loop re-prompts after each option click, so the Text/Leader
 * toggle can be flipped before picking. The toggle value is read from and written back to the
 * command's settings. Leader placement goes through GetNC, and when a surface reference comes back
 * it attaches a history record (version 1, slots 100, 200, 201). ReplayHistory reads that record
 * back to move the leader's plane origin.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Collections.Generic;

namespace Commands.Commands
{
	/// <summary>
	/// Visually displays the length of the specified curve in a text or leader form.
	/// </summary>
	[System.Runtime.InteropServices.Guid("897b69c5-d801-3d9d-b323-a7a497736662")]
	public class DimCurveLengthCommand : Command
	{
		/// <returns>The command name as it appears on the Rhino command list.</returns>
		public override string EnglishName
		{
			get { return LOC.COMMANDNAME("DimCurveLength"); }
		}

		/// <summary>
		/// Called by Rhino when the user wants to run the command.
		/// </summary>
		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			var rc = Rhino.Commands.Result.Failure;
			// The Text/Leader choice persists across runs: it is read here and saved at the end of
			// RunCommand whatever the outcome.
			bool make_leader = Settings.GetBool("MakeLeader", true);
			GetObject go;
			Rhino.Input.GetResult get_rc;
			// An option click ends Get, so a fresh getter is built each pass and the loop only
			// stops on a non-option result; go and get_rc live outside the loop because the code
			// after it reads them.
			while (true)
			{
				go = new GetObject();
				go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select curve", 104));
				OptionToggle makeLeaderToggle = new OptionToggle(make_leader, Rhino.UI.Localization.LocalizeCommandOptionValue("Text", 1412), Rhino.UI.Localization.LocalizeCommandOptionValue("Leader", 1413));
				var toggleTypeIndex = go.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("Type", 1174), ref makeLeaderToggle);
				go.GeometryFilter = Rhino.DocObjects.ObjectType.Curve;
				go.DisablePreSelect();
				go.InactiveDetailPickEnabled = true;
				go.LockedObjectSelect = true;
				get_rc = go.Get();
				if (get_rc == Rhino.Input.GetResult.Option)
				{
					// Only the Type toggle is registered, so this index check is the one place the
					// toggle value is taken over.
					if (toggleTypeIndex == go.Option().Index)
						make_leader = makeLeaderToggle.CurrentValue;
				}
				else
					break;
			}

			if (get_rc == Rhino.Input.GetResult.Object)
			{
				var obj_ref = go.Object(0);
				if (null != obj_ref)
				{
					var s = "";
					Guid curve_id = obj_ref.ObjectId;
					if (curve_id != Guid.Empty)
					{
						// The annotation stores a field expression rather than a number, so the
						// text engine evaluates the length from the curve id; for example
						// "%<CurveLength("<id>")>%".
						s = "%<CurveLength(\"" + curve_id.ToString() + "\")>%";
						// When the pick refers to a component rather than the whole object, the
						// expression becomes "<id>:<type>,<index>" with the component type written
						// as its integer value.
						if (!obj_ref.GeometryComponentIndex.IsUnset())
							s = string.Format("%<CurveLength(\"{0}:{1},{2}\")>%", curve_id, (int)obj_ref.GeometryComponentIndex.ComponentIndexType, obj_ref.GeometryComponentIndex.Index);
					}

					var plane = new Plane(Plane.WorldXY);
					var dim_style = doc.DimStyles.Current;
					if (make_leader)
					{
						var points = new List<Point3d>();
						var get_nc = new GetNC();
						ObjRef plane_surface_ref = null;
						// GetCurve fills plane and points with the leader's plane and vertices; a
						// leader needs at least two points, so a single point creates nothing.
						rc = get_nc.GetCurve(ref plane, ref points, ref plane_surface_ref, doc, mode);
						if (rc == Rhino.Commands.Result.Success && 1 < points.Count)
						{
							var leader = Leader.Create(s, plane, dim_style, points.ToArray());

							// Recording is switched on so the history record can be attached, then
							// restored to the saved value right after the leader is added.
							var recording_enabled = Rhino.ApplicationSettings.HistorySettings.RecordingEnabled;
							if (!recording_enabled)
								Rhino.ApplicationSettings.HistorySettings.RecordingEnabled = true;
							Rhino.DocObjects.HistoryRecord history = null;
							if (null != plane_surface_ref)
							{
								// Version 1 must match the check in ReplayHistory; if storing the
								// first leader point on the surface in slot 100 fails, the leader
								// is added without history.
								history = new Rhino.DocObjects.HistoryRecord(this, 1);
								if (!history.SetPoint3dOnObject(100, plane_surface_ref, points[0]))
									history = null;
								else
								{
									// A positive serial number means the pick came through a
									// detail; the detail is stored as an ObjRef in slot 200 and as
									// a Guid in slot 201, and replay reads only the Guid.
									var detail_view_serial_number = plane_surface_ref.SelectionViewDetailSerialNumber();
									if (0 < detail_view_serial_number)
									{
										var detail_view = doc.Objects.Find(detail_view_serial_number);
										if (null != detail_view)
										{
											var detail_view_ref = new ObjRef(detail_view);
											history.SetObjRef(200, detail_view_ref);
											history.SetGuid(201, detail_view.Id);
										}
									}
								}
							}

							doc.Objects.AddLeader(leader, null, history, false);
							Rhino.ApplicationSettings.HistorySettings.RecordingEnabled = recording_enabled;

							rc = Rhino.Commands.Result.Success;
						}
					}
					else
					{
						// The text starts on WorldXY and gets its real plane once the position has
						// been picked.
						var text = TextEntity.Create(s, Plane.WorldXY, dim_style, false, 0.0, 0.0);
						using (var getpoint = new GetPoint())
						{
							getpoint.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Text position", 977));
							getpoint.Get();
							rc = getpoint.CommandResult();
							if (rc == Rhino.Commands.Result.Success)
							{
								// Uses the construction plane of the view that was clicked in; if
								// no view is returned the plane stays WorldXY, and in both cases
								// its origin moves to the picked point.
								var view = getpoint.View();
								if (null != view)
								{
									plane = view.ActiveViewport.ConstructionPlane();
									plane.UpdateEquation();
								}
								plane.Origin = getpoint.Point();
								text.Plane = plane;
								doc.Objects.AddText(text, null);
							}
						}
					}
				}
			}
			else
				rc = go.CommandResult();

			doc.Views.Redraw();
			Settings.SetBool("MakeLeader", make_leader);
			return rc;
		}

		/// <summary>
		/// Moves the leader to the surface point stored in slot 100. Any history version other than
		/// 1, or an unset point, is rejected. When slot 201 names a detail, the point is mapped
		/// through that detail's world-to-page transform. Only the plane origin of the single
		/// result leader changes; its orientation is kept.
		/// </summary>
		protected override bool ReplayHistory(Rhino.DocObjects.ReplayHistoryData replay)
		{
			if (1 != replay.HistoryVersion)
				return false;

			Point3d p = new Point3d();
			if (!replay.TryGetPoint3dOnObject(100, out p))
				return false;
			if (Point3d.Unset == p)
				return false;

			Guid detail_view_id = Guid.Empty;
			replay.TryGetGuid(201, out detail_view_id);
			if (Guid.Empty != detail_view_id)
			{
				var detail_view = replay.Document.Objects.Find(detail_view_id) as Rhino.DocObjects.DetailViewObject;
				if (null != detail_view)
				{
					var xform = detail_view.WorldToPageTransform;
					p.Transform(xform);
				}
			}

			var leader_object = replay.Results[0].ExistingObject as Rhino.DocObjects.LeaderObject;
			if (null == leader_object)
				return false;

			var leader = leader_object.Geometry as Leader;
			var plane = leader.Plane;
			plane.Origin = p;
			leader.Plane = plane;

			replay.Results[0].UpdateToLeader(leader, null);
			return true;
		}
	}
}
