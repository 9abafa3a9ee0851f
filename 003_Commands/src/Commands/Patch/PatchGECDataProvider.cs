/*
 * Supplies the global edge continuity evaluator with the patch being built, the faces around its
 * boundary and an evaluation profile that carries the patch command's tolerances. Constructing it
 * subscribes to the patch view model and registers it as the bridge singleton's provider, and
 * Dispose clears that registration. Patch changes raise UpdateRequired, while tolerance changes
 * are copied into the cached profile and announced through PropertyChanged, both on the UI thread.
 * The profile is built lazily and dropped when the evaluator's view model changes, so the next
 * read rebuilds it.
 */
using Commands.Commands.GlobalEdgeContinuity;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI.Internal.TabPanels.Controls;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace Commands.Commands.Patch
{
	internal class PatchGECDataProvider : IGECDataProvider
	{
		public event EventHandler UpdateRequired = delegate { };
		public event PropertyChangedEventHandler PropertyChanged = delegate { };

		private readonly PatchViewModel vm;
		private EvaluationSettingsProfile? _profile = null;

		public PatchGECDataProvider(PatchViewModel vm)
		{
			this.vm = vm;

			vm.PropertyChanged += OnViewModelPropertyChanged;

			GECDataBridge.Instance.Provider = this;
		}

		/// <summary>
		/// Before a profile exists every property is editable; once it is built, the four tolerance
		/// values mirrored from the patch command are locked and any other name stays editable.
		/// </summary>
		public bool CanEdit(string propertyName)
		{
			if (_profile == null)
			{
				return true;
			}

			var canEdits = new bool[]
			{
				propertyName != "DTol", // Do not allow changing Global tolerance
				propertyName != "ATol", // Do not allow changing Angle tolerance
				propertyName != "CRTol", // Do not allow changing Curvature tolerance
				propertyName != "FlatRadius", // Do not allow changing Flat Radius
			};

			return canEdits.All(x => x);
		}

		/// <summary>
		/// Each tolerance branch reads Profile, so a change that arrives before any read first
		/// builds the profile and then writes the same value again.
		/// </summary>
		private void OnViewModelPropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			if (e.PropertyName.Equals(nameof(vm.Patch)))
			{
				RaiseUpdateRequired();
			}
			else if (e.PropertyName.Equals(nameof(vm.Tol)))
			{
				Profile.DTol = vm.Tol;
				RaisePropertyChanged(nameof(Profile.DTol));
			}
			else if (e.PropertyName.Equals(nameof(vm.ATol)))
			{
				Profile.ATol = vm.ATol;
				RaisePropertyChanged(nameof(Profile.ATol));
			}
			else if (e.PropertyName.Equals(nameof(vm.CTol)))
			{
				Profile.CRTol = vm.CTol;
				RaisePropertyChanged(nameof(Profile.CRTol));
			}
			else if (e.PropertyName.Equals(nameof(vm.FlatRadius)))
			{
				Profile.FlatRadius = vm.FlatRadius;
				RaisePropertyChanged(nameof(Profile.FlatRadius));
			}
		}

		public Brep Face => vm.Patch;

		/// <summary>
		/// Collects a duplicate of every face adjacent to each boundary constraint that refers to a
		/// brep edge; constraints on plain curves add nothing, and a face touched by two boundary
		/// edges is added twice. A new list is built on every read.
		/// </summary>
		public IList<Brep> SurroundingBrepFaces
		{
			get
			{
				List<Brep> faces = new List<Brep>();
				foreach (ObjRefContinuity boundaryEdge in vm.BoundaryCurveConstraints)
				{
					if (boundaryEdge.ObjRef?.Curve() is BrepEdge edge)
					{
						Brep edgeBrep = edge.Brep;

						foreach (int index in edge.AdjacentFaces())
						{
							BrepFace face = edgeBrep.Faces[index];
							faces.Add(face.DuplicateFace(duplicateMeshes: false));
						}
					}
				}

				return faces;
			}
		}

		public void NotifyGECViewModelChanged(GlobalEdgeContinuityViewModel viewModel)
		{
			_profile = null;  // Next time we get it it will use the new ViewModel
		}

		public EvaluationSettingsProfile Profile
		{
			get
			{
				if (_profile == null)
				{
					var geclVm = GECDataBridge.Instance.ViewModel;
					if (geclVm != null)
					{
						// Starts from a copy of the evaluator's current profile so its other
						// settings carry over, then overwrites the tolerances and name with the
						// patch command's values.
						_profile = new EvaluationSettingsProfile(geclVm.CurrentProfile);
					}
					else
					{
						_profile = EvaluationSettingsProfile.Default;
					}

					_profile.DTol = vm.Tol;
					_profile.ATol = vm.ATol;
					_profile.CRTol = vm.CTol;
					_profile.FlatRadius = vm.FlatRadius;
					_profile.Name = "Patch Command Profile";
				}

				return _profile;
			}
		}

		public void Dispose()
		{
			GECDataBridge.Instance.Provider = null;
		}

		private void RaiseUpdateRequired()
		{
			// Marshalled to the UI thread so handlers that refresh the panel run there, whatever
			// thread changed the view model.
			RhinoApp.InvokeOnUiThread(new Action(() =>
			{
				UpdateRequired?.Invoke(this, EventArgs.Empty);
			}));
		}

		private void RaisePropertyChanged(string propertyName)
		{
			RhinoApp.InvokeOnUiThread(new Action(() =>
			{
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
			}));

			// Also raise the CanEditX version
			RhinoApp.InvokeOnUiThread(new Action(() =>
			{
				// Listeners bound to the matching CanEdit state are told to re-query alongside the
				// value itself.
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("CanEdit" + propertyName));
			}));
		}
	}
}
