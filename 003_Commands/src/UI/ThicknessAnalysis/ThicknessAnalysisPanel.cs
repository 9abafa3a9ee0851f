/*
 * Provides a document panel for the thickness visual analysis mode, along with the view model
 * behind it. Each document gets one view model, created on first request and kept in its runtime
 * data, and the panel switches to the shown document's instance in PanelShown. The distance range
 * and the wire setting are written through to application settings and trigger a redraw of all
 * documents. The on/off state is read live from a native suppression flag. Closing the panel turns
 * the mode off on every object and clears the suppression.
 */
using System;
using System.Runtime.InteropServices;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using d = System.Drawing;
using sd = System.Drawing;

#pragma warning disable CS0618 // Type or member is obsolete, we still support it

namespace Commands.UI.ThicknessAnalysis
{
	[Guid("C0C9E0F1-D554-453B-8712-A020ACE0B8E4")]
	[RhinoPanelStyle(PanelStyles.Document)]
	public class ThicknessAnalysisPanel : AnalysisDisplayPanel, IHelp
	{
		/// <summary>
		/// Starts as a parameterless instance with DocumentSerialNumber 0 until PanelShown supplies
		/// the document's own view model. It becomes null when that document is not found.
		/// </summary>
		private ThicknessAnalysisViewModel ViewModel = new ThicknessAnalysisViewModel();

		public override void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
		{
			// A serial number of 0 keeps the current view model. For any other serial, FromDoc
			// returns null when the document is missing, which is why later uses go through ?.
			if (documentSerialNumber > 0)
			{
				ViewModel = ThicknessAnalysisViewModel.FromDoc(RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber));
				DataContext = ViewModel;
			}
			ViewModel?.SyncConduitVisibleFromState();
			// Paired with the removal in PanelHidden, so each show adds one handler and each hide
			// removes it.
			RhinoDoc.DocumentPropertiesChanged += RhinoDoc_DocumentPropertiesChanged;
			base.PanelShown(documentSerialNumber, reason);
		}

		protected override void SyncDisplayToggle()
		{
			ViewModel?.SyncConduitVisibleFromState();
		}

		public override void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
		{
			RhinoDoc.DocumentPropertiesChanged -= RhinoDoc_DocumentPropertiesChanged;
			base.PanelHidden(documentSerialNumber, reason);
		}

		public override void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
		{
			base.PanelClosing(documentSerialNumber, onCloseDocument);
			var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
			if (doc is null)
				return;
			RemoveAllObjects(doc);
			// Clears the suppression flag, so ConduitVisible reads true again for this document.
			UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetThicknessDisplaySuppressed(documentSerialNumber, false);
			doc.Views.Redraw();
		}

		private static void RemoveAllObjects(RhinoDoc doc)
		{
			if (doc == null) return;
			var mode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoThicknessAnalysisModeId);
			if (mode == null) return;
			// Locked and hidden objects are included so that none of them keep the analysis mode
			// after removal.
			var settings = new ObjectEnumeratorSettings { NormalObjects = true, LockedObjects = true, HiddenObjects = true };
			// Redraw is turned off while the mode is switched off object by object, then turned
			// back on before one final Redraw.
			doc.Views.RedrawEnabled = false;
			var objects = doc.Objects.GetObjectList(settings);
			foreach (var rhinoObject in objects)
			{
				if( rhinoObject.InVisualAnalysisMode(mode))
					rhinoObject.EnableVisualAnalysisMode(mode, false);
			}
			doc.Views.RedrawEnabled = true;
			doc.Views.Redraw();
		}

		private void RhinoDoc_DocumentPropertiesChanged(object sender, DocumentEventArgs e)
		{
			var onUiThread = RhinoApp.IsOnMainThread;
		}

		public ThicknessAnalysisPanel(RhinoDoc doc) : base(VisualAnalysisMode.RhinoThicknessAnalysisModeId)
		{
			DataContext = ViewModel;
			CreateUI();
		}


		public static Guid PanelId => typeof(ThicknessAnalysisPanel).GUID;

		private void CreateUI()
		{
			var currentPosition = new PointF(0, 0);
			// Help opens on mouse-up only if the pointer moved less than 5 units since mouse-down.
			// A press at (10,10) released at (13,14) has a distance of exactly 5 and opens
			// nothing.
			var triggerThreshold = 5f;
			var helpButton = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemHelpSvg, Localization.LocalizeString("Help", 3335));
			helpButton.MouseDown += (_, e) =>
			{
				currentPosition = Mouse.Position;
				e.Handled = true;
			};
			helpButton.MouseUp += (_, e) =>
			{
				if (Distance(currentPosition, Mouse.Position) < triggerThreshold)
				{
					CallForHelp();
				}
				// Reset so that a later mouse-up without a matching mouse-down measures from the
				// origin.
				currentPosition = new PointF(0, 0);
				e.Handled = true;
			};

			var addButton = new ImageButton(Rhino.Resources.ResourceIds.PlusCircleSvg, Localization.LocalizeString("Add Objects", 3336));
			addButton.Click += (_, _) =>
			{
				// The display is switched on only when the add call reports true. Removing objects
				// leaves the display as it is.
				if (OnAddRemoveObjects(true))
				{
					ViewModel.ConduitVisible = true;
				}
			};
			var removeButton = new ImageButton(Rhino.Resources.ResourceIds.RemoveObjectsSvg, Localization.LocalizeString("Remove Objects", 3337));
			removeButton.Click += (_, _) =>
			{
				OnAddRemoveObjects(false);
			};
			var removeAllButton = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg, Rhino.Resources.ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Remove All Objects", 4252));
			removeAllButton.Click += (_, _) => {
				// Looks the document up by the view model's serial number. A missing document
				// makes RemoveAllObjects return at once.
				RemoveAllObjects(RhinoDoc.FromRuntimeSerialNumber(ViewModel.DocumentSerialNumber));
			};

			var adjustButton = new ImageButton(Rhino.Resources.ResourceIds.Svg_MeshFromSurfacePolysurfaceSvg, Localization.LocalizeString("Adjust Mesh", 3338));
			adjustButton.Click += (_, _) => ViewModel?.AdjustMesh();


			var topButtons = new TopRowButtonLayout
			{
				ItemPadding = Padding.Empty,
				Items =
				{
					addButton,
					removeButton,
					removeAllButton,
					adjustButton,
					helpButton,
				}
			};

			var toggle = new ToggleSwitch
			{
				ToolTip = Localization.LocalizeString("Toggle Thickness Analysis Display", 4243)
			};
			// The toggle follows ConduitVisible, whose setter flips the native suppression flag.
			toggle.BindDataContext(c => c.IsOn, (ThicknessAnalysisViewModel m) => m.ConduitVisible);

			var showAnalysis = new TableLayout
			{
				Rows =
				{
					null,
					new TableRow(new TableCell(toggle, false)),
					null,
				},
				Padding = new Padding(0, 5, 0, 0)
			};

			var toolbarContent = new StackLayout
			{
				Orientation = Orientation.Horizontal,
				Padding = new Padding(5, 5, 10, 5),
				Spacing = 4,
				VerticalContentAlignment = Eto.Forms.VerticalAlignment.Top,
				Items =
				{
					new StackLayoutItem(topButtons, true),
					showAnalysis
				}
			};

			const int boxSize = 70;

			// MinValue 0 keeps both bounds non-negative. With OnValid, the bound value updates
			// only on a valid entry.
			var maxBox = new NumericUpDownWithUnitParsing{ MinValue = 0, ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnValid, Size = new Size(boxSize, -1)};
			maxBox.BindDataContext(c => c.Value, (ThicknessAnalysisViewModel m) => m.Max);

			var minBox = new NumericUpDownWithUnitParsing{ MinValue = 0, ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnValid, Size = new Size(boxSize, -1)};
			minBox.BindDataContext(c => c.Value, (ThicknessAnalysisViewModel m) => m.Min);

			var midLabel = new Label{ TextAlignment = TextAlignment.Left};
			midLabel.TextBinding.BindDataContext((ThicknessAnalysisViewModel m) => m.Mid);

			var ColorMappingsLayout = new RhinoPanelTableLayout
			{
				Padding = new Padding(10, 0, 10, 10),
				Rows =
				{
					new TableLayout
					{
						Rows =
						{
							new TableLayout
							{
								Spacing = new Size(5,0),
								Rows = {
									new TableRow(
										new ImageView
										{
											Image = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(Rhino.Resources.ResourceIds.ThicknessColorGradientPng),
											Size = new Size(20,50)
										},
										new TableLayout
										{
											Rows =
											{
												new TableRow(maxBox, null),
												new TableRow(midLabel, null),
												new TableRow(minBox, null),
											},
											Spacing = Rhino.Runtime.HostUtils.RunningOnOSX ? new Size(0, 25) : new Size(0, 19),
											Padding = new Padding(0, 0)
										})
								}
							}
						}
					}
				}
			};

			var showWires = new CheckBox();
			// Two-way, so checking the box sets ShowIsoCurves, which saves the setting and
			// redraws.
			showWires.BindDataContext(c => c.Checked, (ThicknessAnalysisViewModel m) => m.ShowIsoCurves, DualBindingMode.TwoWay);
			showWires.Text = Localization.LocalizeString("Show wires", 3339);

			ColorMappingsLayout.Rows.Add(showWires);
			ColorMappingsLayout.Rows.Add(null);

			Content = CreateToolbarContent(toolbarContent, ColorMappingsLayout);
		}

		public string HelpUrl => "commands/thicknessanalysis.htm";
		private void CallForHelp()
		{
			RhinoHelp.Show(HelpUrl);
		}

		internal static float Distance(PointF a, PointF b)
		{
			// Euclidean distance: from (10,10) to (13,14) gives sqrt(9+16) = 5.
			var x = b.X - a.X;
			var y = b.Y - a.Y;
			return (float)Math.Sqrt(x*x + y*y);
		}
	}

	public class ThicknessAnalysisViewModel : ViewModel
	{
		/// <summary>
		/// GetValue creates the view model through the private constructor on first request and
		/// returns the stored one afterwards, so each document has a single instance. A null
		/// document yields null.
		/// </summary>
		public static ThicknessAnalysisViewModel FromDoc(RhinoDoc doc) => doc?.RuntimeData.GetValue(typeof(ThicknessAnalysisViewModel), rhinoDoc => new ThicknessAnalysisViewModel(rhinoDoc)) as ThicknessAnalysisViewModel;

		public ThicknessAnalysisViewModel()
		{

		}

		Interval m_DistanceRange;
		bool m_ShowIsoCurves;

		private ThicknessAnalysisViewModel(RhinoDoc doc)
		{
			// Settings are read once here. Later changes flow the other way, from the setters into
			// application settings.
			DocumentSerialNumber = doc.RuntimeSerialNumber;
			m_DistanceRange = Rhino.ApplicationSettings.ThicknessAnalysisSettings.DistanceRange;
			m_ShowIsoCurves = Rhino.ApplicationSettings.ThicknessAnalysisSettings.ShowIsoCurves;
			AnalysisDisplayPanel.RedrawAllDocuments();
		}
		public uint DocumentSerialNumber { get; }

		public Interval DistanceRange
		{
			get => m_DistanceRange;
			set
			{
				// Only a changed range is saved and announced. Max, Mid and Min are all raised
				// here because each is derived from this one interval.
				if (SetProperty(value, ref m_DistanceRange))
				{
					Rhino.ApplicationSettings.ThicknessAnalysisSettings.DistanceRange = m_DistanceRange;
					RaisePropertyChanged(nameof(Max));
					RaisePropertyChanged(nameof(Mid));
					RaisePropertyChanged(nameof(Min));
					AnalysisDisplayPanel.RedrawAllDocuments();
				}
			}
		}

		public double Max
		{
			get => m_DistanceRange.Max;
			set
			{
				// The edit goes to a local copy so the interval is rebuilt whole. With a range of
				// 1 to 10, setting Max to 8 passes Interval(1, 8) to DistanceRange, and Mid
				// becomes 4.5.
				var max = m_DistanceRange.Max;
				if (SetProperty(value, ref max))
					DistanceRange = new Interval(m_DistanceRange.Min, max);
			}
		}

		public double Min
		{
			get => m_DistanceRange.Min;
			set
			{
				// Same pattern as Max, keeping the current upper bound.
				var min = m_DistanceRange.Min;
				if (SetProperty(value, ref min))
					DistanceRange = new Interval(min, m_DistanceRange.Max);
			}
		}


		/// <summary>
		/// Text form of the interval's midpoint, recomputed on each read.
		/// </summary>
		public string Mid => m_DistanceRange.Mid.ToString();

		public bool ShowIsoCurves
		{
			get => m_ShowIsoCurves;
			set
			{
				if (SetProperty(value, ref m_ShowIsoCurves))
				{
					// After SetProperty succeeds, the value is saved to settings and the property
					// is raised again.
					Rhino.ApplicationSettings.ThicknessAnalysisSettings.ShowIsoCurves = m_ShowIsoCurves = value;
					RaisePropertyChanged(nameof(ShowIsoCurves));
					AnalysisDisplayPanel.RedrawAllDocuments();
				}
			}
		}

		public void AdjustMesh()
		{
			var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber);
			if (doc is null)
				return;
			var analysis_mode = VisualAnalysisMode.RhinoThicknessAnalysisModeId;
			VisualAnalysisMode.AdjustAnalysisMeshes(doc, analysis_mode);
		}
		public bool ConduitVisible
		{
			// Read live from the native flag on every get: visible means not suppressed.
			get => !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetThicknessDisplaySuppressed(DocumentSerialNumber);
			set
			{
				// Setting the current state does nothing, so no change event is raised.
				if (value == ConduitVisible)
					return;

				UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetThicknessDisplaySuppressed(DocumentSerialNumber, !value);
				RaisePropertyChanged(nameof(ConduitVisible));
			}
		}

		/// <summary>
		/// Re-raises ConduitVisible when the display is toggled elsewhere.
		/// The suppressed flag is read live from the native analysis mode, with no caching.
		/// </summary>
		public void SyncConduitVisibleFromState()
		{
			RaisePropertyChanged(nameof(ConduitVisible));
		}
	}
}
