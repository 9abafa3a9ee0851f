/*
 * Runs the per-document side of draft angle analysis: one view model per document, kept in the
 * document's runtime data, that re-meshes analysed objects, computes draft curves and toggles the
 * native analysis display. AddPartingLine stores the angle range and calls RunSilhouette.
 * RunSilhouette starts one background task per object and requested angle, and waits on them
 * behind a prompt that Esc can cancel. It gathers finished results through OnTaskCompleted into a
 * shared list, then adds all the curves under a single undo record. The three Add flags choose
 * which angles are computed and together decide EnablePartingLineButton.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Display;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;
using static Rhino.UI.Localization;
using Layer = Rhino.DocObjects.Layer;

namespace Commands.UI.DraftAngleAnalysis
{
    public class DraftAngleAnalysisViewModel : ViewModel
      {
        public static DraftAngleAnalysisViewModel FromDoc(RhinoDoc doc)
        {
          // Looks up the model stored for this document and creates it on first request; returns
          // null when doc is null.
          return doc?.RuntimeData.GetValue(typeof(DraftAngleAnalysisViewModel), rhinoDoc => new DraftAngleAnalysisViewModel(rhinoDoc)) as DraftAngleAnalysisViewModel;
        }

      /// <summary>
      /// Filled by OnTaskCompleted while RunSilhouette waits, and emptied before and after each run
      /// so curves never carry over from one run to the next.
      /// </summary>
      private readonly List<Curve> m_list_draft_curves = new List<Curve>();

        private DraftAngleAnalysisViewModel(RhinoDoc doc)
        {
            DocumentSerialNumber = doc.RuntimeSerialNumber;
        }

        /// <summary>
        /// Leaves DocumentSerialNumber at 0. The document lookups below fall back to the static
        /// model's active document whenever their own lookup yields null.
        /// </summary>
        public DraftAngleAnalysisViewModel() { }

        public uint DocumentSerialNumber { get; }

        public void AdjustMesh()
        {
          var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber) ??
                    RhinoDoc.FromRuntimeSerialNumber(DraftAngleAnalysisStaticViewModel.Instance.DocumentSerialNumber);
          if (doc == null)
            return;

          var mode_id = VisualAnalysisMode.RhinoDraftAngleAnalysisModeId;
          // Rebuilds the analysis meshes of the objects in draft angle mode for the document found
          // above.
          VisualAnalysisMode.AdjustAnalysisMeshes(doc, mode_id);
        }

        bool m_add_min_draft_curve;
        public bool AddMinDraftCurve
        {
          get => m_add_min_draft_curve;
          set
          {
            SetProperty(value, ref m_add_min_draft_curve, nameof(AddMinDraftCurve));
            // The button's enabled state is derived from these flags, so each flag change
            // announces it again.
            RaisePropertyChanged(nameof(EnablePartingLineButton));
          }
        }
        bool m_add_max_draft_curve;
        public bool AddMaxDraftCurve
        {
          get => m_add_max_draft_curve;
          set
          {
            SetProperty(value, ref m_add_max_draft_curve, nameof(AddMaxDraftCurve));
            RaisePropertyChanged(nameof(EnablePartingLineButton));
          }
        }

        bool m_add_parting_curves;
        public bool AddPartingCurves
        {
          get => m_add_parting_curves;
          set
          {
            SetProperty(value, ref m_add_parting_curves, nameof(AddPartingCurves));
            RaisePropertyChanged(nameof(EnablePartingLineButton));
          }
        }

        double m_max_range;
        double m_min_range;

        bool m_enable_parting_line_button;    
        /// <summary>
        /// True when at least one of the three curve kinds is requested. It is recomputed on every
        /// read, so a value given to the setter is overwritten at the next get.
        /// </summary>
        public bool EnablePartingLineButton
        {
          get
          {
            if (AddMinDraftCurve || AddMaxDraftCurve || AddPartingCurves)
            {
              m_enable_parting_line_button = true;
            }
            else
            {
              m_enable_parting_line_button = false;
            }
            return m_enable_parting_line_button;
          }
          set => SetProperty(value, ref m_enable_parting_line_button, nameof(EnablePartingLineButton));
        }

        /// <summary>
        /// Keeps the range in fields for RunSilhouette to read. The values are treated as degrees,
        /// since RunSilhouette converts them with ToRadians.
        /// </summary>
        public void AddPartingLine(Vector3d direction, double maxRange, double minRange)
        {
          m_max_range = maxRange;
          m_min_range = minRange;
          RunSilhouette(0, direction);
        }

        void RunSilhouette(double draftAngle, Vector3d directionVector3D)
        {
          var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber) ??
             RhinoDoc.FromRuntimeSerialNumber(DraftAngleAnalysisStaticViewModel.Instance.DocumentSerialNumber);
          if (doc == null)
            return;

          var draft_mode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoDraftAngleAnalysisModeId);
          var objects = doc.Objects.Where(c => c.InVisualAnalysisMode(draft_mode)).ToList();
          if (!objects.Any()) // No objects in draft mode, nothing to do.
            return;

          // Note, if we here call doc.ModelAbsoluteTolerance and
          // doc.ModelAngleToleranceRadians from a worker thread,
          // this can crash.
          var tol = doc.ModelAbsoluteTolerance;
          var angle_tol = doc.ModelAngleToleranceRadians;
          // One task runs per object and requested angle: with all three flags on and two objects,
          // six tasks run.
          var tasks = new List<System.Threading.Tasks.Task<IEnumerable<Silhouette>>>();

          GetCancel gc = new GetCancel();
          gc.SetCommandPrompt(LocalizeString("Creating silhouettes... Press Esc to cancel", 11));
          foreach (var obj in objects)
          {
            var objref = new ObjRef(obj);

            if (AddPartingCurves)
            {
              // Parting curves use the middle of the range: a range of 2 to 10 gives 6 degrees,
              // about 0.105 radians.
              var mid = (m_max_range + m_min_range) / 2;
              // The same token both stops queued tasks from starting and is handed to the draft
              // computation, so Esc cancels both.
              var mid_task = System.Threading.Tasks.Task.Run(() => CreateSilhouettes(objref, RhinoMath.ToRadians(mid), directionVector3D, tol, angle_tol, gc.Token), gc.Token);
              tasks.Add(mid_task);
            }

            if (AddMinDraftCurve)
            {
              var initial_task = System.Threading.Tasks.Task.Run(() => CreateSilhouettes(objref, RhinoMath.ToRadians(m_min_range), directionVector3D, tol, angle_tol, gc.Token), gc.Token);
              tasks.Add(initial_task);
            }

            if (AddMaxDraftCurve)
            {
              var final_task = System.Threading.Tasks.Task.Run(() => CreateSilhouettes(objref, RhinoMath.ToRadians(m_max_range), directionVector3D, tol, angle_tol, gc.Token), gc.Token);
              tasks.Add(final_task);
            }
          }
          // Emptied before the handler is attached, so only this run's results are collected.
          m_list_draft_curves.Clear();
          gc.TaskCompleted += OnTaskCompleted;
          // Blocks until the tasks end or the user cancels; finished tasks feed the list through
          // OnTaskCompleted.
          gc.WaitAll(tasks, doc);

          // All curves are added inside one undo record, so a single undo removes them together;
          // the new curves are then selected.
          using (var undo_record = new RhinoDocUndoRecord(doc, LocalizeString("Silhouette Draft", 2632)))
          {
            var guids = new List<Guid>();
            if (m_list_draft_curves.Any())
            {
              foreach (var rhinoCurve in m_list_draft_curves)
              {
                guids.Add(doc.Objects.AddCurve(rhinoCurve));
              }
            }
            doc.Objects.Select(guids, true);
          }

          doc.Views.Redraw();
          m_list_draft_curves.Clear();
        }


        /// <summary>
        /// Computes draft curves at draftAngle, given in radians, relative to the direction.
        /// Returns null when the object is gone or when the geometry is null. Also returns null for
        /// a block instance with no definition.
        /// </summary>
        static IEnumerable<Silhouette> CreateSilhouettes(ObjRef objref, double draftAngle,
          Vector3d directionVector3D, double tolerance, double angleTolerance, CancellationToken cancelToken)
          {
            var rhino_object = objref.Object();
            if (rhino_object == null)
              return null;

            GeometryBase obj;

            if (rhino_object is InstanceObject iobj)
            {
              if (iobj.InstanceDefinition == null)
                return null;
              var silhouettes = new List<Silhouette>();
              // do the flattening
              iobj.Explode(true, out var geometries, out var attributes, out var xforms);
              for (var i = 0; i < geometries.Length; i++)
              {
                if (geometries[i].Visible)
                {
                  obj = geometries[i].Geometry;
                  // Hidden pieces are skipped, and so is anything other than a mesh, extrusion,
                  // surface or brep.
                  if (obj is Mesh || obj is Extrusion || obj is Surface || obj is Brep)
                  {
                    obj.Transform(xforms[i]);
                    silhouettes.AddRange(Silhouette.ComputeDraftCurve(obj, draftAngle, directionVector3D, tolerance, angleTolerance, cancelToken));
                  }
                }
              }
              return silhouettes;
            }

            obj = objref.Geometry();
            // A SubD is converted to a brep first and then goes through the same call as other
            // geometry.
            if (objref.Object().ObjectType == ObjectType.SubD)
            {
              var subD = obj as SubD;
              if (subD != null)
                obj = subD.ToBrep(SubDToBrepOptions.DefaultUnpacked);
            }
            if (obj == null)
              return null;

            return Silhouette.ComputeDraftCurve(obj, draftAngle, directionVector3D, tolerance, angleTolerance, cancelToken);
          }

          void OnTaskCompleted(object sender, TaskCompleteEventArgs e)
          {
            // Cancelled, faulted or foreign tasks and null results add nothing to the list.
            if (!(e.Task is System.Threading.Tasks.Task<IEnumerable<Silhouette>> task) || task.Status != System.Threading.Tasks.TaskStatus.RanToCompletion)
              return;
            var result = task.Result;
            if (result == null)
              return;

            m_list_draft_curves.AddRange(result.Select(silhouette => silhouette.Curve));
          }

          /// <summary>
          /// The inverse of the native per-document suppression flag. Setting the current value
          /// does nothing and raises no event.
          /// </summary>
          public bool ConduitVisible
          {
            get => !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetDraftAngleDisplaySuppressed(DocumentSerialNumber);
            set
            {
              if (value == ConduitVisible) return;
              UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetDraftAngleDisplaySuppressed(DocumentSerialNumber, !value);
              RaisePropertyChanged(nameof(ConduitVisible));
            }
          }

          /// <summary>
          /// Announces the property again so bindings reread the native flag after it has been
          /// changed elsewhere.
          /// </summary>
          public void SyncConduitVisibleFromState()
          {
            RaisePropertyChanged(nameof(ConduitVisible));
          }
        }
}
