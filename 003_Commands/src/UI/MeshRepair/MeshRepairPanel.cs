/*
 * Shows a three-page mesh repair wizard for one document. The pages share a single view model kept
 * in that document's runtime data, so every page and every later lookup see the same state. The
 * host panel shows the page at the view model's CurrentPanelIndex and swaps its content whenever
 * that index changes, listening only while the panel is loaded. The first page shows the view
 * model's text and binds its Check, Repair and Next buttons to the view model's commands and
 * enabled flags.
 */
using System;
using System.Runtime.InteropServices;
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;
using Rhino.UI.Controls;
using Commands.ViewModels;
using Rhino;

namespace Commands.UI.MeshRepair
{
	[Guid("BA2D7D41-FE6E-4C5D-9D6B-6147D8F7EE3B")]
	public class MeshRepairPanel : Scrollable, IHelp
	{
		readonly uint m_docserial;

		public static Guid PanelId => typeof(MeshRepairPanel).GUID;

		public MeshRepairPanel(uint documentRuntimeSerialNumber)
		{
			Border = BorderType.None;

			m_docserial = documentRuntimeSerialNumber;
			Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Medium);

			// If the document or its view model cannot be found, construction stops here,
			// WizardPanels stays null and Dispose skips it.
			var doc = RhinoDoc.FromRuntimeSerialNumber(documentRuntimeSerialNumber);
			if (doc is null)
				return;

			var view = doc.RuntimeData.GetValue(typeof(MeshRepairWizardViewModel), rhinoDoc => new MeshRepairWizardViewModel(documentRuntimeSerialNumber)) as MeshRepairWizardViewModel;
			if (view == null)
				return;
			DataContext = view;

			WizardPanels = new MeshRepairWizardPanel[]
			{
				new MeshRepairPanel0(view),
				new MeshRepairPanel1(view),
				new MeshRepairPanel2(view),
			};

			Content = WizardPanels[view.CurrentPanelIndex];

			Load += (sender, args) =>
			{
				view.CurrentPanelIndexChanged += View_CurrentPanelIndexChanged;
			};
			UnLoad += (sender, args) =>
			{
				view.CurrentPanelIndexChanged -= View_CurrentPanelIndexChanged;
			};
		}

		private void View_CurrentPanelIndexChanged(object sender, EventArgs e)
		{
			var doc = RhinoDoc.FromRuntimeSerialNumber(m_docserial);
			if (doc is null)
				return;

			// The view model is looked up again by serial number rather than captured.
			// CurrentPanelIndex must stay within 0 to 2, or the array lookup throws.
			if (doc.RuntimeData.GetValue(typeof(MeshRepairWizardViewModel), rhinoDoc => new MeshRepairWizardViewModel(m_docserial)) is not MeshRepairWizardViewModel view)
				return;

			Content = WizardPanels[view.CurrentPanelIndex];
		}

		MeshRepairWizardPanel[] WizardPanels { get; }

		#region IHelp
		public string HelpUrl => "commands/meshrepair.htm";
		#endregion

		protected override void Dispose(bool disposing)
		{
			if (disposing && WizardPanels != null)
			{
				foreach (var panel in WizardPanels)
				{
					panel.Dispose();
				}
			}
			base.Dispose(disposing);
		}
	}

	class MeshRepairPanel0 : MeshRepairWizardPanel
	{
		TextArea m_text_area;

		public MeshRepairPanel0(MeshRepairWizardViewModel dataContext) : base(dataContext)
		{
			InitializeComponent();

			LoadComplete += (sender, e) => ThemeSettings.ThemeChanged += OnThemeChanged;
			UnLoad += (sender, e) => ThemeSettings.ThemeChanged -= OnThemeChanged;
		}

		private void OnThemeChanged(object sender, EventArgs e)
		{
			if (Rhino.Runtime.HostUtils.RunningOnWindows)
				m_text_area.BackgroundColor = ThemeSettings.Content.List.Enabled.Background;
		}

		private void InitializeComponent()
		{
			m_text_area = new TextArea { ReadOnly = true };
			m_text_area.TextBinding.BindDataContext((MeshRepairWizardViewModel m) => m.TextAreaText);

			var checkButton = new Button { Text = Rhino.UI.Localization.LocalizeString("Check Mesh", 1216) };
			checkButton.BindDataContext(c => c.Enabled, (MeshRepairWizardViewModel m) => m.CheckButtonEnabled);
			checkButton.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.CheckMeshCommand);
			var repairButton = new Button { Text = Rhino.UI.Localization.LocalizeString("Repair Mesh", 1217) };
			repairButton.BindDataContext(c => c.Enabled, (MeshRepairWizardViewModel m) => m.RepairMeshBtnEnabled);
			repairButton.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.RepairMeshCommand);
			var nextButton = new Button { Text = Rhino.UI.Localization.LocalizeString("Next", 1218) };
			nextButton.BindDataContext(c => c.Enabled, (MeshRepairWizardViewModel m) => m.NextButtonEnabled);
			nextButton.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.NextCommand);

			var buttonStack = new StackLayout
			{
				Padding = Padding.Empty,
				Spacing = Spacing,
			};

			if (Rhino.Runtime.HostUtils.RunningOnOSX)
			{
				buttonStack.HorizontalContentAlignment = HorizontalAlignment.Left;
				buttonStack.Items.Add(new TableLayout
				{
					Padding = new Padding(0),
					Rows = { new TableRow(new TableCell(checkButton), new TableCell(repairButton)) }
				});
				buttonStack.Items.Add(new StackLayoutItem(nextButton) { HorizontalAlignment = HorizontalAlignment.Right });
			}
			else if (Rhino.Runtime.HostUtils.RunningOnWindows)
			{
				m_text_area.BackgroundColor = ThemeSettings.Content.List.Enabled.Background;
				m_text_area.TextColor = Rhino.ApplicationSettings.AppearanceSettings.GetPaintColor(Rhino.ApplicationSettings.PaintColor.TextEnabled).ToEto();

				buttonStack.HorizontalContentAlignment = HorizontalAlignment.Stretch;
				buttonStack.Items.Add(checkButton);
				buttonStack.Items.Add(repairButton);
				buttonStack.Items.Add(nextButton);
			}

			Content = new TableLayout
			{
				Spacing = SpacingSize,
				Rows =
				{
					new TableRow(m_text_area) { ScaleHeight = true },
					buttonStack
				}
			};
		}
	}
}
