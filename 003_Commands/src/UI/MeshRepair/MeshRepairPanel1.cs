/*
 * Builds a mesh-repair wizard page with a read-only text area, six checkboxes, and Repair and Undo
 * buttons, all bound to the view model. macOS and Windows get different layouts, and on Windows
 * the text area's background follows theme changes while the panel is loaded.
 */
using Commands.ViewModels;
using Eto.Drawing;
using Eto.Forms;
using Rhino.ApplicationSettings;
using Rhino.Runtime;
using Rhino.UI;

namespace Commands.UI.MeshRepair
{
  class MeshRepairPanel1 : MeshRepairWizardPanel
  {
    TextArea m_text_area;

    public MeshRepairPanel1(MeshRepairWizardViewModel dataContext)
      : base(dataContext)
    {
      DataContext = dataContext;
      InitializeComponent();

      // Subscribing on load and unsubscribing on unload keeps the handler attached only while the
      // panel is shown.
      LoadComplete += (sender, e) =>
      {
        ThemeSettings.ThemeChanged += OnThemeChanged;
      };
      UnLoad += (sender, e) =>
      {
        ThemeSettings.ThemeChanged -= OnThemeChanged;
      };
    }

    private void OnThemeChanged(object sender, System.EventArgs e)
    {
      if (HostUtils.RunningOnWindows)
        this.m_text_area.BackgroundColor = ThemeSettings.Content.List.Enabled.Background;
    }

    private void InitializeComponent()
    {
      m_text_area = new TextArea { ReadOnly = true };
      m_text_area.TextBinding.BindDataContext((MeshRepairWizardViewModel m) => m.TextAreaText, DualBindingMode.TwoWay);

      var degenerateFaces = new CheckBox { };
      degenerateFaces.TextBinding.BindDataContext((MeshRepairWizardViewModel m) => m.DegenerateFacesText, DualBindingMode.OneWay);
      degenerateFaces.BindDataContext(c => c.Checked, (MeshRepairWizardViewModel m) => m.DegererateFacesChecked);

      var zeroLengthEdges = new CheckBox { };
      zeroLengthEdges.TextBinding.BindDataContext((MeshRepairWizardViewModel m) => m.ZeroLengthEdgesText, DualBindingMode.OneWay);
      zeroLengthEdges.BindDataContext(c => c.Checked, (MeshRepairWizardViewModel m) => m.ZeroLengthEdgesChecked);

      var duplicateFaces = new CheckBox { };
      duplicateFaces.TextBinding.BindDataContext((MeshRepairWizardViewModel m) => m.DuplicateFacesText, DualBindingMode.OneWay);
      duplicateFaces.BindDataContext(c => c.Checked, (MeshRepairWizardViewModel m) => m.DuplicateFacesChecked);

      var nonManifoldEdges = new CheckBox { };
      nonManifoldEdges.TextBinding.BindDataContext((MeshRepairWizardViewModel m) => m.NonManifoldEdgesText, DualBindingMode.OneWay);
      nonManifoldEdges.BindDataContext(c => c.Checked, (MeshRepairWizardViewModel m) => m.NonManifoldEdgesChecked);

      var inconsistentNormals = new CheckBox { };
      inconsistentNormals.TextBinding.BindDataContext((MeshRepairWizardViewModel m) => m.InconsistentNormalsText, DualBindingMode.OneWay);
      inconsistentNormals.BindDataContext(c => c.Checked, (MeshRepairWizardViewModel m) => m.InconsistentNormalsChecked);

      var disjointPieces = new CheckBox { };
      disjointPieces.TextBinding.BindDataContext((MeshRepairWizardViewModel m) => m.DisjointPiecesText, DualBindingMode.OneWay);
      disjointPieces.BindDataContext(c => c.Checked, (MeshRepairWizardViewModel m) => m.DisjointChecked);

      var repairBtn = new Button { Text = Localization.LocalizeString("Repair", 1219) };
      repairBtn.BindDataContext(c => c.Enabled, (MeshRepairWizardViewModel m) => m.RepairMeshBtnEnabled);
      repairBtn.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.RepairMeshCommand);

      var undoBtn = new Button { Text = Localization.LocalizeString("Undo", 1220) };
      undoBtn.BindDataContext(c => c.Enabled, (MeshRepairWizardViewModel m) => m.UndoButtonEnabled);
      undoBtn.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.UndoCommand);
      if (HostUtils.RunningOnOSX)
      {
        Content = new TableLayout
        {
          Spacing = SpacingSize,
          Rows =
        {
          new TableRow(m_text_area) { ScaleHeight = true },
          new StackLayout
          {
            Padding = 0,
            HorizontalContentAlignment = HorizontalAlignment.Stretch,
            Spacing = 8,
            Items =
            {
              new StackLayoutItem(degenerateFaces),
              new StackLayoutItem(zeroLengthEdges),
              new StackLayoutItem(duplicateFaces),
              new StackLayoutItem(nonManifoldEdges),
              new StackLayoutItem(inconsistentNormals),
              new StackLayoutItem(disjointPieces),
              new StackLayoutItem(new TableLayout
              {
                Rows =
                {
                  new TableRow(new []
                  {
                    new TableCell(repairBtn, true),
                    new TableCell(undoBtn, true)
                  })
                }
              })
            }
          },
          new TableRow(new NextBackButtons(ViewModel, false, true))
        }
        };
        return;
      }

      if (HostUtils.RunningOnWindows)
      {
        m_text_area.BackgroundColor = ThemeSettings.Content.List.Enabled.Background;
        m_text_area.TextColor = AppearanceSettings.GetPaintColor(PaintColor.TextEnabled).ToEto();
        degenerateFaces.TextColor = GetLabelColor(degenerateFaces);
        disjointPieces.TextColor = GetLabelColor(disjointPieces);
        duplicateFaces.TextColor = GetLabelColor(duplicateFaces);
        inconsistentNormals.TextColor = GetLabelColor(inconsistentNormals);
        nonManifoldEdges.TextColor = GetLabelColor(nonManifoldEdges);
        zeroLengthEdges.TextColor = GetLabelColor(zeroLengthEdges);

        Content = new TableLayout
        {
          Spacing = SpacingSize,
          Rows =
        {
          new TableRow(m_text_area) { ScaleHeight = true },
          new StackLayout
          {
            Padding = 0,
            HorizontalContentAlignment = HorizontalAlignment.Stretch,
            Spacing = 8,
            Items =
            {
              new StackLayoutItem(degenerateFaces),
              new StackLayoutItem(zeroLengthEdges),
              new StackLayoutItem(duplicateFaces),
              new StackLayoutItem(nonManifoldEdges),
              new StackLayoutItem(inconsistentNormals),
              new StackLayoutItem(disjointPieces),
              new StackLayoutItem(repairBtn),
              new StackLayoutItem(undoBtn),
              new StackLayoutItem(new Label()),
            }
          },
          new TableRow(new NextBackButtons(ViewModel, false, true))
        }
        };

      }

    }

    /// <summary>
    /// Picks the disabled text colour when the control is disabled. It is read only once, at build
    /// time.
    /// </summary>
    private Color GetLabelColor(Control ctrl)
    {
      var paintElement = PaintColor.TextEnabled;
      if (!ctrl.Enabled)
        paintElement = PaintColor.TextDisabled;
      return AppearanceSettings.GetPaintColor(paintElement).ToEto();
    }
  }
}
