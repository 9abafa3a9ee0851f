/*
 * Commits the fill patch held by an externally assigned view model as one undo step. An edited
 * input patch is shown again and replaced in place, keeping its id; otherwise a new brep is added.
 * A fill history record and the model copy as user data are then attached, and the view model is
 * reset.
 */
using System;
using System.Runtime.InteropServices;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands.FillSrf
{
	[CommandStyle(Style.Hidden | Style.DoNotRepeat | Style.NotUndoable)]
	[Guid("59330C95-FFD3-4FFA-A3EC-0E2AF325AA7F")]
	public class FillSrfAddCommand : Command
	{
		public FillSrfAddCommand()
		{
			Instance = this;
		}
		internal static FillSrfAddCommand Instance { get; private set; }

		public override string EnglishName => "FillSrfAdd";

		internal FillSrfViewModel ViewModel { get; set; }

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			// A missing view model, or one built for another open document, ends the command as a
			// success with nothing changed.
			if (ViewModel == null || ViewModel.Document.RuntimeSerialNumber != doc.RuntimeSerialNumber)
				return Result.Success;
			if (!string.IsNullOrEmpty(ViewModel.Warning))
				RhinoApp.WriteLine(ViewModel.Warning);
			if (!string.IsNullOrEmpty(ViewModel.Error))
				RhinoApp.WriteLine(ViewModel.Error);
			var brep = ViewModel.Patch;
			if (brep == null || !brep.IsValid)
				return Result.Success;
			// Captured before any document change so the same analysis mode can be re-enabled on
			// the committed object further down.
			var success = ViewModel.VisualAnalysisMode(out var displayMode);
			var model = ViewModel.Model.Duplicate();
			uint? undo = doc.BeginUndoRecord(LOC.COMMANDNAME("FillSrf"));
			var id = Guid.Empty;
			var hrDefaultEnable = HistorySettings.RecordingEnabled;
			if (ViewModel.InputPatch != null)
			{
				doc.Objects.Show(ViewModel.InputPatch, true);
				// History is rebuilt if recording is on or if the edited object already carried a
				// record; in the second case the old record is deleted first.
				var hr = hrDefaultEnable;
				var inputPatch = doc.Objects.Find(ViewModel.InputPatch.ObjectId);
				if (inputPatch != null && inputPatch.HasHistoryRecord())
				{
					hr = true;
					inputPatch.DeleteHistoryRecord();
				}
				if (doc.Objects.Replace(ViewModel.InputPatch, brep))
				{
					id = ViewModel.InputPatch.ObjectId;
					ViewModel.InputPatch = null;
				}
				if (hr && id != Guid.Empty)
				{
					var command = FillSrfCommand.Instance;
					var record = new HistoryRecord(command, command.HistoryRecordVersion);
					ViewModel.RecordHistoryRecord(id, record);
					var ro = doc.Objects.Find(id);
					// With recording off, it is switched on only around SetHistory and set back to
					// the user's setting right after.
					if (!hrDefaultEnable)
						HistorySettings.RecordingEnabled = true;
					var ok = ro.SetHistory(record);
					HistorySettings.RecordingEnabled = hrDefaultEnable;
					if (!ok)
						RhinoApp.WriteLine("Failed to update history after editing.");
				}
			}
			else
			{
				id = doc.Objects.AddBrep(brep);
				if (hrDefaultEnable)
				{
					var command = FillSrfCommand.Instance;
					var record = new HistoryRecord(command, command.HistoryRecordVersion);
					ViewModel.RecordHistoryRecord(id, record);
					doc.Objects.Find(id).SetHistory(record);
				}
			}

			if (id != Guid.Empty)
			{
				var ro = doc.Objects.Find(id);
				if (ro != null)
				{
					// Any earlier model user data is removed first so the object holds exactly
					// one: the copy taken before the undo record began.
					var userData = ro.Attributes.UserData.Find(typeof(FillSrfModel));
					if (userData != null)
						ro.Attributes.UserData.Remove(userData);
					ro.Attributes.UserData.Add(model);
					if (success)
						ro.EnableVisualAnalysisMode(displayMode, true);
					ro.CommitChanges();
				}
			}

			if (undo.HasValue)
				doc.EndUndoRecord(undo.Value);
			ViewModel.Reset();
			doc.Views.Redraw();
			return Result.Success;
		}
	}
}
