using System;
using System.Collections.Generic;
using System.Linq;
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
	[CommandStyle(Style.Hidden | Style.DoNotRepeat | Style.NotUndoable)]
	[Guid("438397B8-9797-4FF9-8078-09F4C1CCA71E")]
	public class FillSrfSelectCommand : Rhino.Commands.Command
	{
		public FillSrfSelectCommand()
		{
			Instance = this;
		}
		internal static FillSrfSelectCommand Instance { get; private set; }

		public override string EnglishName => "FillSrfSelect";

		internal FillSrfViewModel ViewModel { get; set; }
		internal TrulyObservableOrderedSet<ObjRefContinuity> Collection { get; set; }

		private bool IsSelectionModifierDown()
		{
			if (Eto.EtoEnvironment.Platform.IsMac) return (Keyboard.Modifiers & Keys.Application) != 0;
			if (Eto.EtoEnvironment.Platform.IsWindows) return (Keyboard.Modifiers & Keys.Control) != 0;
			return false;
		}

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			if (ViewModel == null)
				return Result.Failure;

			// Record current selected objects
			var current = new HashSet<ObjRefContinuity>(Collection);

			// Deselect all objects other than curves and points before initial pick selection
			foreach (var o in doc.Objects.GetSelectedObjects(false, false))
			{
				// Only curves and points stay selected, matching the geometry filter used for
				// picking below.
				if ((o.ObjectType & (ObjectType.Point | ObjectType.Curve)) == 0)
					o.Select(false, true);
			}

			// Set selected constraint objects
			foreach (var c in Collection)
			{
				// Edges and other sub-objects are selected as components; whole objects are
				// selected as objects.
				if (c.ObjRef.GeometryComponentIndex != ComponentIndex.Unset)
					c.ObjRef.Object()?.SelectSubObject(c.ObjRef.GeometryComponentIndex, true, true);
				else
					c.ObjRef.Object()?.Select(true, true);
			}
			doc.Views.Redraw();
			// Preselect new constraints / Deselect
			var go = new GetObject();
			go.SetCommandPrompt(LOC.STR("Select edges, curves, guide curves, and points"));
			go.ReferenceObjectSelect = false;
			go.GeometryFilter = ObjectType.Curve | ObjectType.Point;
			go.AcceptNothing(true);
			// Scripts can type a number for continuity: negative is Internal, 0 is G0, 1 is G1, 2
			// or more is G2.
			if (mode == RunMode.Scripted)
				go.AcceptNumber(true, true);
			go.DeselectAllBeforePostSelect = false;
			// Already selected objects can be picked again, so clicking an existing constraint
			// reaches the removal branch.
			go.AlreadySelectedObjectSelect = true;
			var rc = Result.Success;
			using (new MyMouseCallback())
			{
				for (; ; )
				{
					go.ClearCommandOptions();
					if (mode == RunMode.Scripted)
						go.AddOptionEnumList(LOC.STR("Continuity"), FillSrfViewModel.NextContinuity);
					// Redraw is on only while waiting for input; batch changes after each pick are
					// made with redraw off.
					doc.Views.RedrawEnabled = true;
					var rcobj = go.GetMultiple(1, -1);
					doc.Views.RedrawEnabled = false;
					// Pre-selection applies to the first GetMultiple call only.
					go.EnablePreSelect(false, true);
					if (rcobj == GetResult.Option)
					{
						FillSrfViewModel.NextContinuity = go.GetSelectedEnumValue<FillSrfContinuity>();
						continue;
					}

					if (rcobj == GetResult.Number)
					{
						var value = (int)go.Number();
						if (value < 0)
							FillSrfViewModel.NextContinuity = FillSrfContinuity.Internal;
						else if (value == 0)
							FillSrfViewModel.NextContinuity = FillSrfContinuity.G0;
						else if (value == 1)
							FillSrfViewModel.NextContinuity = FillSrfContinuity.G1;
						else if (value >= 2)
							FillSrfViewModel.NextContinuity = FillSrfContinuity.G2;
						continue;
					}
					if (rcobj == GetResult.Cancel)
					{
						Collection.Clear();
						Collection.AddRange(current);
						rc = Result.Cancel;
						break;
					}
					if (rcobj == GetResult.Nothing)
						break;
					if (rcobj == GetResult.Object)
					{
						// Collect selections
						if (go.ObjectCount >= 1)
						{
							var objectCount = go.ObjectCount;
							// With Ctrl (Command on Mac) held, picked items are removed from the
							// set; otherwise they are added.
							var clear = !IsSelectionModifierDown();
							for (var i = 0; i < objectCount; i++)
							{
								var objref = go.Object(i);
								var o = objref.Object();
								if (o == null)
									continue;
								// While adding, objects that are already constraints are skipped
								// so none is added twice.
								if (clear && ViewModel.AllConstraints.Any(c => ObjRefComparer.Default.Equals(c.ObjRef, objref)))
									continue;
								if (clear)
								{
									if (o is PointObject)
									{
										objref.Point();
										Collection.Add(ObjRefContinuity.Point(objref));
									}
									else
									{
										var crv = objref.Curve();
										if (crv != null)
										{
											// Internal continuity is not kept for brep edges: an
											// edge picked while Internal is chosen becomes G1, and
											// that G1 stays the choice for later picks.
											if (FillSrfViewModel.NextContinuity == FillSrfContinuity.Internal)
											{
												if (objref.GeometryComponentIndex.ComponentIndexType == ComponentIndexType.BrepEdge)
													FillSrfViewModel.NextContinuity = FillSrfContinuity.G1;
											}
											Collection.Add(ObjRefContinuity.Curve(objref, FillSrfViewModel.NextContinuity));
										}
									}
								}
								else
								{
									var obj = objref.Object();
									if (objref.GeometryComponentIndex == ComponentIndex.Unset)
										obj.Select(false, true);
									else
										obj.SelectSubObject(objref.GeometryComponentIndex, false, true);
									var remove = Collection.FirstOrDefault(c => ObjRefComparer.Default.Equals(c.ObjRef, objref));
									if (remove != null)
										Collection.Remove(remove);
								}
							}
							ViewModel?.Document?.Views.Redraw();
						}
						continue;
					}
				}
			}
			doc.Views.RedrawEnabled = true;
			return rc;
		}

		class MyMouseCallback : MouseCallback, IDisposable
		{
			// This flag indicates whether the CTRL key was pressed when the left mouse button went down 
			// *before* RhGet monopolized the mouse input. Because of how modal dialogs work in MacOS, we can't
			// just query the state of the modifier keys during the processing of MouseDown/MouseUp messages.
			// So instead, we record the state of the control key in this flag and use that flag when handling
			// mouse events.
			bool CtrlWasDownOnMouseDown;

			/// <summary>
			/// Set the Enabled property of the class to true after it has been constructed.
			/// </summary>
			public MyMouseCallback()
			{
				Enabled = true;
			}

			public void Dispose()
			{
				Enabled = false;
			}

			protected override void OnMouseDown(MouseCallbackEventArgs e)
			{
				CtrlWasDownOnMouseDown = (Keyboard.Modifiers & Keys.Control) != 0;

				base.OnMouseDown(e);
			}

			protected override void OnMouseDoubleClick(MouseCallbackEventArgs e)
			{
				// Pass events consumed by Ctrl+DblClk to prevent Rhino crash from unhandled CtrlDef edit events.
				if (CtrlWasDownOnMouseDown)
					e.Cancel = true;

				base.OnMouseDoubleClick(e);
			}
		}
	}
}
