/*
 * Merges two selected surfaces into one brep through Brep.MergeSurfaces, with a live preview and
 * command-line options. MergeSrfModel holds tolerance, angle tolerance, smoothing and roundness,
 * and writes them to or reads them from history records. MergeSrfViewModel exposes those settings
 * as options, stores the two inputs and their pick parameters, and recomputes the merged brep
 * whenever a setting changes. The preview conduit draws that brep. RunCommand selects and hides
 * the inputs, computes the merge, offers the options interactively, restores visibility and then
 * commits the result. ReplayHistory rebuilds the brep from a stored record.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Commands.Preview;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Forms;
using static Rhino.UI.Localization;

namespace Commands.Commands
{
    /// <summary>
    /// Draws the view model's current merge result while the command runs. It is only enabled in
    /// interactive mode, so scripted runs draw nothing.
    /// </summary>
    class MergeSrfPreviewConduit : BrepPreviewConduit, IDisposable
    {

        public MergeSrfPreviewConduit(MergeSrfViewModel viewModel, RunMode mode)
          : base(viewModel.Document, new[] { viewModel.InputA, viewModel.InputB })
        {
            ViewModel = viewModel ?? throw new ArgumentNullException(nameof(viewModel));
            Enabled = mode == RunMode.Interactive;
        }

        /// <summary>
        /// Adds the result's box to the view extents so the preview is not clipped. When there is
        /// no result the box is null and only the base extents apply.
        /// </summary>
        protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
        {
            var bbox = ViewModel.Result?.GetBoundingBox(false);
            if (bbox.HasValue)
            {
                e.IncludeBoundingBox(bbox.Value);
            }

            base.CalculateBoundingBox(e);
        }

        public MergeSrfViewModel ViewModel { get; }

        /// <summary>
        /// Yields an empty list until a result exists. The shading material and color are taken
        /// from the first input's object.
        /// </summary>
        protected override void GetPreviewBreps(DrawEventArgs e, out List<PreviewBreps> breps)
        {
            breps = new List<PreviewBreps>();
            if (ViewModel?.Result != null)
            {
                GetMaterialAndColor(ViewModel.InputA.Object(), e, out var color, out var material);
                breps.Add(new PreviewBreps(ViewModel.Result, material, color, 1));
            }
        }

        /// <summary>
        /// Edge wires are drawn in the highlight color on top of the shaded preview.
        /// </summary>
        protected override void DrawForeground(DrawEventArgs e)
        {
            if (ViewModel?.Result != null)
            {
                e.Display.DrawBrepWires(ViewModel.Result, ChooseOneObjectSettings.HighlightColor, 1);
            }
        }
    }

    class MergeSrfModel
    {
        /// <summary>
        /// A record whose version differs from this value is rejected by ReadHistoryRecord.
        /// </summary>
        public static int HistoryVersion = 20260527;

        /// <summary>
        /// Property initializers run first, so the document values below replace the defaults. The
        /// document angle tolerance is clamped to 0.1°..1°; for example, 5° becomes 1° and 0.01°
        /// becomes 0.1°.
        /// </summary>
        public MergeSrfModel(RhinoDoc document)
        {
            DocumentSerialNumber = document.RuntimeSerialNumber;

            Tolerance = document.ModelAbsoluteTolerance;
            AngleToleranceRadians = RhinoMath.Clamp(document.ModelAngleToleranceRadians, RhinoMath.ToRadians(0.1), RhinoMath.ToRadians(1.0));
        }

        /// <summary>
        /// GetModel compares this value to decide whether the cached model belongs to the current
        /// document.
        /// </summary>
        public uint DocumentSerialNumber { get; }

        public double Tolerance { get; set; } = 0.001;
        
        public double AngleToleranceRadians { get; set; } = RhinoMath.ToRadians(1.0);

        public bool Smooth { get; set; } = true;

        public double Roundness { get; set; } = 1.0;

        /// <summary>
        /// Fields are written as 0–1 for the input refs, 2 tolerance, 3 angle tolerance, 4
        /// roundness and 5 smooth. ReadHistoryRecord reads them back in the same order.
        /// </summary>
        public void WriteHistory(HistoryRecord r, ObjRef objRef0, ObjRef objRef1)
        {
            int field = 0;
            r.SetObjRef(field++, objRef0);
            r.SetObjRef(field++, objRef1);
            r.SetDouble(field++, Tolerance);
            r.SetDouble(field++, AngleToleranceRadians);
            r.SetDouble(field++, Roundness);
            r.SetBool(field++, Smooth);
        }

        /// <summary>
        /// Returns false when the version differs or when any value field is missing. Values read
        /// before the failing field have already been assigned to the model by then.
        /// </summary>
        public bool ReadHistoryRecord(ReplayHistoryData r, out ObjRef objRef0, out ObjRef objRef1)
        {
            objRef0 = objRef1 = null;

            if (r.HistoryVersion != HistoryVersion)
                return false;

            int field = 0;
            objRef0 = r.GetRhinoObjRef(field++);
            objRef1 = r.GetRhinoObjRef(field++);
            
            if (!r.TryGetDouble(field++, out var dValue))
                return false;
            Tolerance = dValue;

            if (!r.TryGetDouble(field++, out dValue))
                return false;
            AngleToleranceRadians = dValue;
            
            if (!r.TryGetDouble(field++, out dValue))
                return false;
            Roundness = dValue;

            if (!r.TryGetBool(field++, out var blValue))
                return false;
            Smooth = blValue;

            return true;
        }
    }

    class MergeSrfViewModel : ViewModel
    {
        /// <summary>
        /// Tracks whether the Roundness option shows a value. It follows Smooth, so turning
        /// smoothing off presents Roundness as empty.
        /// </summary>
        bool _roundnessHasValue;
        ObjRef _inputA, _inputB;
        Brep _result;
        bool _deleteInput = true;
        Point2d _pick2dA = Point2d.Unset;
        Point2d _pick2dB = Point2d.Unset; 

        public MergeSrfViewModel(RhinoDoc doc, MergeSrfModel model)
        {
            Document = doc;
            Model = model;
            _roundnessHasValue = Model.Smooth;
        }

        [RhinoToggle(1, NameProperty = nameof(SmoothName), OffProperty = nameof(No), OnProperty = nameof(Yes))]
        public bool Smooth
        {
            get => Model.Smooth;
            set
            {
                Model.Smooth = value;
                _roundnessHasValue = Model.Smooth;
                RaisePropertyChanged(nameof(Smooth));
                // Roundness is raised as changed too, because whether it shows a value depends on
                // Smooth.
                RaisePropertyChanged(nameof(Roundness));
                Recompute();
            }
        }
        public string SmoothName => LocalizeString("Smooth", 3606);
        public string Yes => LocalizeString("Yes", 14);
        public string No => LocalizeString("No", 15);

        [RhinoNumber(2, NameProperty = nameof(ToleranceName), PromptProperty = nameof(TolerancePrompt))]
        public double Tolerance
        {
            get => Model.Tolerance;
            set
            {
                // Tolerance never goes below the document's absolute tolerance; for example,
                // 0.0001 with a document tolerance of 0.001 is stored as 0.001.
                Model.Tolerance = Math.Max(value, Document.ModelAbsoluteTolerance);
                RaisePropertyChanged(nameof(Tolerance));
                Recompute();
            }
        }
        public string ToleranceName => LocalizeString("Tolerance", 121);
        public string TolerancePrompt => LocalizeString("Joining tolerance", 3612);

        [RhinoNumber(3, MinValue = 0.0, MaxValue = 1.0, NameProperty = nameof(RoundnessName), PromptProperty = nameof(RoundnessPrompt))]
        public double? Roundness
        {
            get => _roundnessHasValue ? Model.Roundness : new double?();
            set
            {
                // Clearing the value hides Roundness but keeps the last stored number in the
                // model.
                _roundnessHasValue = value.HasValue;
                if (value.HasValue) 
                    Model.Roundness = value.Value;
                RaisePropertyChanged(nameof(Roundness));
                Recompute();
            }
        }
        public string RoundnessName => LocalizeString("Roundness", 3614);
        public string RoundnessPrompt => LocalizeString("Roundness between zero and one", 3615);


        /// <summary>
        /// Setting an input raises a change but does not recompute. SetInput writes the fields
        /// directly and then recomputes once.
        /// </summary>
        public ObjRef InputA
        {
            get => _inputA;
            set
            {
                _inputA = value;
                RaisePropertyChanged(nameof(InputA));
            }
        }

        public ObjRef InputB
        {
            get => _inputB;
            set
            {
                _inputB = value;
                RaisePropertyChanged(nameof(InputB));
            }
        }

        [RhinoToggle(10, NameProperty = nameof(DeleteInputName), OnProperty=nameof(Yes), OffProperty=nameof(No))]
        public bool DeleteInput
        {
            get => _deleteInput;
            set
            {
                if (_deleteInput != value)
                {
                    _deleteInput = value;
                    RaisePropertyChanged(nameof(DeleteInput));
                }
            }
        }

        public string DeleteInputName => LocalizeString("DeleteInput", 3848);

        public Brep Result
        {
            get => _result;
            private set
            {
                _result = value;
                RaisePropertyChanged(nameof(Result));
            }
        }

        /// <summary>
        /// Surface (u,v) parameters at the picked locations, which are passed to MergeSurfaces.
        /// </summary>
        public Point2d PickPointA
        {
            get => _pick2dA;
            set
            {
                _pick2dA = value;
                RaisePropertyChanged(nameof(PickPointA));
            }
        }

        public Point2d PickPointB
        {
            get => _pick2dB;
            set
            {
                _pick2dB = value;
                RaisePropertyChanged(nameof(PickPointB));
            }
        }

        public void Recompute()
        {
            // This writes the field directly, so no Result change is raised. Redraw lets the
            // conduit pick up the new brep. Nothing is merged until both inputs are set.
            if (InputA == null || InputB == null)
                return;
            // The document's angle tolerance and the model's stored roundness are passed whatever
            // the Roundness option currently shows. A failed merge stores null here.
            _result = Brep.MergeSurfaces(InputA.Brep(), InputB.Brep(), Tolerance, Document.ModelAngleToleranceRadians, _pick2dA, _pick2dB, Model.Roundness, Smooth);
            Document.Views.Redraw();
        }

        /// <summary>
        /// Success is judged only by Result being non-null after the recompute. If either input is
        /// null, Recompute returns early and the previous Result is what gets tested.
        /// </summary>
        public bool SetInput(ObjRef a, ObjRef b, Point2d pickA, Point2d pickB, out string error)
        {
            _pick2dA = pickA;
            _pick2dB = pickB;
            _inputA = a;
            _inputB = b;
            Recompute();
            if (Result != null)
            {
                error = string.Empty;
                return true;
            }
            error = LocalizeString("Failed to merge surfaces. Edges cannot be trimmed and need to be touching.", 3616);
            return false;
        }

        public RhinoDoc Document { get; }
        public MergeSrfModel Model { get; }
    }


    [Guid("732D82B5-EA5F-4308-9789-1B4EB2BC69E2")]
    public class MergeSrf : Command
    {
        /// <summary>
        /// Cached on the command so that settings carry over between runs in the same document. A
        /// different document gets a fresh model.
        /// </summary>
        MergeSrfModel _model;

        public override string EnglishName => LOC.COMMANDNAME("MergeSrf");

        MergeSrfModel GetModel(RhinoDoc doc)
        {
            if (_model == null || _model.DocumentSerialNumber != doc.RuntimeSerialNumber)
                _model = new MergeSrfModel(doc);
            return _model;
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var model = GetModel(doc);

            // Inputs are kept by default while history recording is on, since history is only
            // attached when the inputs survive.
            var vm = new MergeSrfViewModel(doc, model)
            {
                DeleteInput = !HistorySettings.RecordingEnabled
            };

            // The preview lasts only for this block.
            using (new MergeSrfPreviewConduit(vm, mode))
            {
                var go = new GetObject();
                go.SetCommandPrompt(LocalizeString("Select a pair of surfaces to merge", 3618));
                go.AcceptNothing(true);
                go.EnablePreSelect(true, true);
                go.SubObjectSelect = false;
                go.ReferenceObjectSelect = false;
                go.GeometryFilter = ObjectType.Surface;
                var commandLineView = new CommandLineView(vm);
                // Exactly two surfaces are required. Anything else ends the command with the
                // getter's result code.
                var rc = commandLineView.Run(go, g => g.GetMultiple(2, 2), out var results);
                if (rc != Result.Success || results.Count != 2)
                    return rc;

                try
                {
                    var refs = new List<ObjRef>();
                    var pickPoints = new List<Point2d>();
                    foreach (var result in results)
                    {
                        // Hiding the inputs leaves only the preview visible. The finally block
                        // shows them again on every way out of the try, including failure and
                        // cancel.
                        doc.Objects.Hide(result, true);
                        refs.Add(result);

                        // The pick location on each surface becomes the (u,v) pick point used for
                        // the merge.
                        result.SurfaceParameter(out var u, out var v);
                        pickPoints.Add(new Point2d(u, v));
                    }

                    if (!vm.SetInput(refs[0], refs[1], pickPoints[0], pickPoints[1], out var error))
                    {
                        RhinoApp.WriteLine(error);
                        return Result.Failure;
                    }

                    // Options are offered only interactively. A scripted run commits the first
                    // computed result straight away.
                    if (mode == RunMode.Interactive)
                    {
                        doc.Views.Redraw();
                        var optionList = new GetOption();
                        optionList.SetCommandPrompt(LocalizeString("Merge options", 3619));
                        rc = commandLineView.Run(optionList);
                        if (rc != Result.Success)
                            return rc;
                    }
                }
                finally
                {
                    foreach (var result in results)
                    {
                        doc.Objects.Show(result, true);
                    }
                }

                if (vm.Result != null)
                {
                    if (vm.DeleteInput)
                    {
                        // The first input's object is replaced by the merged brep and the second
                        // is deleted. No history is recorded on this path.
                        doc.Objects.Replace(results[0], vm.Result);
                        doc.Objects.Delete(results[1], true);
                        if (HistorySettings.RecordingEnabled)
                            RhinoApp.WriteLine(LocalizeString("History recording not supported when DeleteInput=Yes", 3850));
                    }
                    else
                    {
                        // The new brep copies the first input's attributes.
                        var attributes = results[0].Object().Attributes;
 
                        var newId = doc.Objects.AddBrep(vm.Result, attributes);
                        var runtimeObject = doc.Objects.Find(newId);
                        if (runtimeObject != null && HistorySettings.RecordingEnabled)
                        {
                            // History is attached only when recording is on and the new object can
                            // be found.
                            var r = new HistoryRecord(this, MergeSrfModel.HistoryVersion);
                            model.WriteHistory(r, results[0], results[1]);
                            runtimeObject.SetHistory(r);
                        }
                    }
                }
            }
            doc.Views.Redraw();
            return Result.Success;
        }

        /// <summary>
        /// Uses a fresh model filled from the record instead of the cached one. Pick points are
        /// taken again from the stored refs, and on success only the first result is updated.
        /// </summary>
        protected override bool ReplayHistory(ReplayHistoryData replayData)
        {
            var model = new MergeSrfModel(replayData.Document);
            var refs = new ObjRef[2];
            if (!model.ReadHistoryRecord(replayData, out refs[0], out refs[1]))
                return false;

            refs[0].SurfaceParameter(out var u, out var v);
            var pickPointA = new Point2d(u, v);
            refs[1].SurfaceParameter(out u, out v);
            var pickPointB = new Point2d(u, v);

            var vm = new MergeSrfViewModel(replayData.Document, model);
            vm.SetInput(refs[0], refs[1], pickPointA, pickPointB, out _);
            if (vm.Result != null)
            {
                _ = replayData.Results[0].UpdateToBrep(vm.Result, null);
                return true;
            }
            return false;
        }
    }
}
