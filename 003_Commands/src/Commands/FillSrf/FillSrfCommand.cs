/*
 * Runs the fill command from a model seeded with the document tolerances. When a selected surface
 * carries stored model user data whose inputs all still exist, it starts from a copy of that data
 * instead and hides the original while editing. Scripted runs loop on command-line options with a
 * live preview until Enter commits or Escape cancels. Interactive runs open one modeless dialog
 * per document. History replay unpacks the result id from four integers and rebuilds from its
 * stored model.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime.Notifications;
using Rhino.UI;

namespace Commands.Commands.FillSrf
{
	[CommandStyle(Style.ScriptRunner)]
	[Guid("727B7E14-A8A3-411E-8EEF-45D76F7D8108")]
	public class FillSrfCommand : Rhino.Commands.Command
	{
		/// <summary>
		/// Keyed by document runtime serial number; an entry lives from dialog creation until its
		/// Closing handler removes it.
		/// </summary>
		readonly Dictionary<uint, FillSrfDialog> _openDialogs = new Dictionary<uint, FillSrfDialog>();

		public FillSrfCommand()
		{
			Instance = this;
		}
		internal static FillSrfCommand Instance { get; private set; }

		internal int HistoryRecordVersion => 28042025;

		public override string EnglishName => LOC.COMMANDNAME("FillSrf");

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			// An interactive run while the document's dialog exists only re-shows that dialog
			// instead of starting another.
			if (mode == RunMode.Interactive && _openDialogs.TryGetValue(doc.RuntimeSerialNumber, out var dialog))
			{
				dialog.Visible = true;
				dialog.BringToFront();
				return Result.Success;
			}

			var rc = Result.Success;
			// Internal tolerance is ten times the absolute one; for example, 0.001 gives 0.01.
			var model = new FillSrfModel
			{
				Tolerance = doc.ModelAbsoluteTolerance,
				AngleTolerance = doc.ModelAngleToleranceDegrees,
				InternalTolerance = 10.0 * doc.ModelAbsoluteTolerance
			};

			var oe = new ObjectEnumeratorSettings {
				SelectedObjectsFilter = true,
				ObjectTypeFilter = ObjectType.Surface | ObjectType.Brep,
			};
			ObjRef objref = null;
			foreach (var ro in doc.Objects.GetObjectList(oe))
			{
				if (ro.Attributes.UserData.Find(typeof(FillSrfModel)) is FillSrfModel result)
				{
					// A stored model with no constraints counts as invalid, as does one whose
					// constraint objects or input surface were deleted. Either way the command
					// ends without editing, and it prints a message only when constraints existed.
					var allInputsValid = result.ConstraintObjectRefs.Count > 0;
					foreach (var cr in result.ConstraintObjectRefs)
					{
						if (doc.Objects.Find(cr.ObjRef.ObjectId) == null)
						{
							allInputsValid = false;
							break;
						}
					}
					if (result.InputSurface != null)
						allInputsValid &= doc.Objects.Find(result.InputSurface.ObjectId) != null;
					if (!allInputsValid)
					{
						if (result.ConstraintObjectRefs.Count > 0)
							RhinoApp.WriteLine(LOC.STR("Unable to edit " + LOC.STR("FillSrf") + " result, input object(s) missing."));
						return Result.Success;
					}
					objref = new ObjRef(ro);
					model = result.Duplicate();
					doc.Objects.Select(objref, false);
					// The original stays hidden while editing; Cancel in the scripted loop shows
					// it again.
					doc.Objects.Hide(objref, true);
					if (_openDialogs.TryGetValue(doc.RuntimeSerialNumber, out var dlg))
						dlg.Close();
					break;
				}
			}
			if (mode == RunMode.Scripted)
			{
				using (var vm = new FillSrfViewModel(model, doc, mode, objref))
				using(GButtonView _ = new GButtonView(vm))
				using (var conduit = new FillSrfPreview(vm) { Enabled = true })
				{
					// Build constraints
					rc = vm.AddConstraints(mode);
					if (rc == Result.Success)
					{
						var cmd = new CommandLineView(vm);
						var go = new GetOption();
						go.SetCommandPrompt(LOC.STR("FillSrf options"));
						go.AcceptNothing(true);
						for (; ; )
						{
							// Update preview
							if (vm.Preview)
							{
								if (vm.Patch == null)
									vm.Patch = vm.CreateResult();
								// Each check that has a value prints ✓ or X, and a null one is
								// left out. So G0 true, G1 false and the rest null print only the
								// G0 and G1 parts.
								string internalText = vm.G0Internal.HasValue ? "Int : " + (vm.G0Internal.Value ? "✓" : "X") + " " : string.Empty;
								string g0Text = vm.G0.HasValue ? "G0 : " + (vm.G0.Value ? "✓" : "X") + " " : string.Empty;
								string g1Text = vm.G1.HasValue ? "G1 : " + (vm.G1.Value ? "✓" : "X") + " " : string.Empty;
								string g2Text = vm.G2.HasValue ? "G2 : " + (vm.G2.Value ? "✓" : "X") : string.Empty;
								RhinoApp.WriteLine(internalText + " " + g0Text + " " + g1Text + " " + g2Text);
								doc.Views.Redraw();
							}

							// Build command line options
							RhinoApp.Wait();
							cmd.BuildCommandLine(go);
							var res = go.Get();

							if (res == GetResult.Option)
							{
								cmd.UpdateViewModel(go);
							}
							else if (res == GetResult.Cancel)
							{
								if (objref != null)
									doc.Objects.Show(objref, true);
								return Result.Cancel;
							}
							else if (res == GetResult.Nothing)
							{
								// Pressing Enter with no option chosen commits through the view
								// model and returns its result code.
								return vm.AddResult();
							}

							doc.Views.Redraw();
						}
					}
				}
			}
			else
			{
				var vm = new FillSrfViewModel(model, doc, mode, objref);
				var dlg = new FillSrfDialog(vm);
				_openDialogs.Add(doc.RuntimeSerialNumber, dlg);

				// New fills pick constraints before the dialog opens; an edited result reuses the
				// constraints from its stored model.
				if (objref == null)
					vm.AddConstraints(mode);

				if (!dlg.RestorePosition())
				{
					var bounds = Screen.PrimaryScreen.Bounds;
					var size = dlg.Size;
					dlg.Location = new Eto.Drawing.Point((int)(bounds.MiddleX - (size.Width / 2f)), (int)(bounds.MiddleY - (size.Height / 2f)));
				}

				// Closing saves the position, drops the dictionary entry so the next run builds a
				// new dialog, and resets the view model.
				dlg.Closing += (sender, e) => {
					dlg.SavePosition();
					_openDialogs.Remove(vm.Document.RuntimeSerialNumber);
					vm.Reset();
				};
				dlg.Show(doc);
				rc = Result.Success;
			}
			return rc;
		}

		internal static int[] ToIntArray(Guid id)
		{
			// Reads the 16 Guid bytes as four Int32 values at offsets 0, 4, 8 and 12, so the id
			// can travel as an integer list.
			const int numInts = 4;
			var bytes = id.ToByteArray();
			var ints = new int[numInts];

			for (var i = 0; i < numInts; i++)
				ints[i] = BitConverter.ToInt32(bytes, i * 4);

			return ints;
		}

		internal static Guid FromIntArray(int[] ints)
		{
			// Expects at least four integers. Each is written back to its own 4-byte slot, so a
			// round trip through ToIntArray returns the same Guid.
			const int numInts = 4;
			var bytes = new byte[16];

			for (var i = 0; i < numInts; i++)
				Array.Copy(BitConverter.GetBytes(ints[i]), 0, bytes, 4 * i, 4);

			return new Guid(bytes);
		}

		protected override bool ReplayHistory(ReplayHistoryData replayData)
		{
			// Records carrying a lower version number than the current one are rejected, and
			// replay reports failure.
			if (replayData.HistoryVersion < HistoryRecordVersion)
			{
				RhinoApp.WriteLine("History record version is not supported.");
				return false;
			}

			var success = replayData.TryGetInts(0, out int[] ints);

			var id = Guid.Empty;
			if (success)
				id = FromIntArray(ints);

			RhinoObject ro = null;
			if (success)
			{
				ro = replayData.Document.Objects.Find(id);
				success = ro != null;
			}

			FillSrfModel model = null;
			if (success)
			{
				model = ro.Attributes.UserData.Find(typeof(FillSrfModel)) as FillSrfModel;
				success = model != null;
			}

			if (success)
			{
				// Each earlier step runs only if the previous one succeeded; replay then works on
				// the Duplicate of the stored model with preview off.
				model = model.Duplicate();
				using (var vm = new FillSrfViewModel(model, replayData.Document, RunMode.Scripted, null))
				{
					vm.Preview = false;
					success = vm.ReplayHistoryRecord(ro, replayData);
				}
			}
			return success;
		}
	}
}
