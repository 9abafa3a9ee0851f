/*
 * Builds the second mesh repair wizard page: a read-only text area, repair command buttons each
 * paired with a help button, a normals checkbox, undo, and back navigation. Every control binds to
 * the view model set as the data context. The Windows text area background follows theme changes
 * only while the panel is loaded.
 */
using System;

using Commands.ViewModels;
using Eto.Drawing;
using Eto.Forms;

using Rhino.ApplicationSettings;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Theme;

using EtoExtensions = Rhino.UI.EtoExtensions;
using Localization = Rhino.UI.Localization;

namespace Commands.UI.MeshRepair
{
  class MeshRepairPanel2 : MeshRepairWizardPanel
  {
    private TextArea m_text_area;

      public MeshRepairPanel2(MeshRepairWizardViewModel dataContext) : base(dataContext)
      {
          // The base constructor stores the view model but does not set the data context, and the
          // bindings below read from the data context.
          DataContext = dataContext;

          InitializeComponent();

          // Subscribing on load and unsubscribing on unload keeps the static theme event from
          // holding on to an unloaded panel.
          LoadComplete += (sender, e) =>
          {
              ThemeSettings.ThemeChanged += OnThemeChanged;
          };

          UnLoad += (sender, e) =>
          {
              ThemeSettings.ThemeChanged -= OnThemeChanged;
          };
      }

      private void OnThemeChanged(object sender, EventArgs e)
      {
          if (Rhino.Runtime.HostUtils.RunningOnWindows)
          {
              m_text_area.BackgroundColor = ThemeSettings.Content.List.Enabled.Background;
          }
      }

      private void InitializeComponent()
    {

        TextArea textArea;
        CheckBox chkUnifyMeshNormals;
        Button btnDeleteFaces;
        Button btnPatchFace;
        Button btnFillHole;
        Button btnFillAllHoles;
        Button btnSplitEdge;
        Button btnSwapEdge;
        Button btnRebuildMesh;
        Button btnMatchEdges;
        Button btnAlignVertices;
        TableLayout tblMeshRepairMethods;

        m_text_area = textArea = new TextArea()
        {
          ReadOnly = true,
        };

        textArea.TextBinding.BindDataContext((MeshRepairWizardViewModel m) => m.TextAreaText);

        chkUnifyMeshNormals = new CheckBox();
        chkUnifyMeshNormals.TextBinding.BindDataContext((MeshRepairWizardViewModel m) => m.P2ChkUnifyMeshNormalsTxt, DualBindingMode.OneWay);
        chkUnifyMeshNormals.BindDataContext(c => c.Checked, (MeshRepairWizardViewModel m) => m.P2ChkUnifyMeshNormalsChecked);

        btnDeleteFaces = new Button { Text = Localization.LocalizeString("Delete Faces", 1221) };
        btnDeleteFaces.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2DeleteFacesCmd);

        btnPatchFace = new Button { Text = Localization.LocalizeString("Patch Face", 1222) };
        btnPatchFace.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2PatchFaceCmd);

        btnFillHole = new Button { Text = Localization.LocalizeString("Fill Hole", 1223) };
        btnFillHole.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2FillHoleCmd);

        btnFillAllHoles = new Button { Text = Localization.LocalizeString("Fill All Holes", 1224) };
        btnFillAllHoles.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2FillAllHolesCmd);

        btnSplitEdge = new Button { Text = Localization.LocalizeString("Split Edge", 1225) };
        btnSplitEdge.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2SplitEdgeCmd);

        btnSwapEdge = new Button { Text = Localization.LocalizeString("Swap Edge", 1226) };
        btnSwapEdge.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2SwapEdgeCmd);

        btnRebuildMesh = new Button { Text = Localization.LocalizeString("Rebuild Mesh", 1227) };
        btnRebuildMesh.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2RebuildMeshCmd);

        btnMatchEdges = new Button { Text = Localization.LocalizeString("Match Edges", 1228) };
        btnMatchEdges.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2MergeMeshEdgeCmd);

        btnAlignVertices = new Button { Text = Localization.LocalizeString("Align Vertices", 2066) };
        btnAlignVertices.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2AlignMeshVerticesCmd);

        tblMeshRepairMethods = new TableLayout
        {
          Spacing = SpacingSize,

          Rows =
          {
            new TableRow(
              btnAlignVertices,
              new TableCell(new Button { Text = Localization.LocalizeString("Help...", 1575) }.With(b =>
              {
                  b.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2HelpCmd8);
              }), false)
            ),
            new TableRow(
              new TableCell(btnMatchEdges, true),
              new TableCell(new Button { Text = Localization.LocalizeString("Help...", 1568) }.With(b =>
              {
                b.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2HelpCmd0);
              }), false)
            ),
            new TableRow(
              btnDeleteFaces,
              new TableCell(new Button { Text = Localization.LocalizeString("Help...", 1569) }.With(b =>
              {
                b.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2HelpCmd1);
              }), false)
            ),
            new TableRow(
              btnPatchFace,
              new TableCell(new Button { Text = Localization.LocalizeString("Help...", 1570) }.With(b =>
              {
                b.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2HelpCmd2);
              }), false)
            ),
            new TableRow(
              btnFillHole,
              new TableCell(new Button { Text = Localization.LocalizeString("Help...", 1571) }.With(b =>
              {
                b.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2HelpCmd3);
              }), false)
            ),
            new TableRow(
              btnFillAllHoles,
              new TableCell(new Button { Text = Localization.LocalizeString("Help...", 1572) }.With(b =>
              {
                b.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2HelpCmd4);
              }), false)
            ),
            new TableRow(
              btnSplitEdge,
              new TableCell(new Button { Text = Localization.LocalizeString("Help...", 1573) }.With(b =>
              {
                b.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2HelpCmd5);
              }), false)
            ),
            new TableRow(
              btnSwapEdge,
              new TableCell(new Button { Text = Localization.LocalizeString("Help...", 1574) }.With(b =>
              {
                b.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2HelpCmd6);
              }), false)
            ),
            new TableRow(
              btnRebuildMesh,
              new TableCell(new Button { Text = Localization.LocalizeString("Help...", 1575) }.With(b =>
              {
                b.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.P2HelpCmd7);
              }), false)
            ),
            new TableRow(chkUnifyMeshNormals),
          }
        };

        var btnUndo = new Button { Text = Localization.LocalizeString("Undo", 1576) };
        btnUndo.BindDataContext(c => c.Command, (MeshRepairWizardViewModel m) => m.UndoCommand);
        var rowUndo = new TableRow(btnUndo);

        var rowBackNext = new TableRow(new NextBackButtons(ViewModel, true, false));

        var lblSeparator = RhinoLayout.NewLabelSeparator(Localization.LocalizeString("Advanced Repair Tools", 1229), WrapMode.None);
        var tbl = new TableLayout
        {
          Spacing = SpacingSize,

          Rows =
          {
            new TableRow(textArea) {  ScaleHeight = true },
            lblSeparator,
            tblMeshRepairMethods
          }
        };

        if (Rhino.Runtime.HostUtils.RunningOnOSX)
        {
            tblMeshRepairMethods.Rows.Add(rowUndo);
        }
        else if (Rhino.Runtime.HostUtils.RunningOnWindows)
        {
            textArea.BackgroundColor = ThemeSettings.Content.List.Enabled.Background;
            textArea.TextColor = Rhino.UI.EtoExtensions.ToEto(Rhino.ApplicationSettings.AppearanceSettings.GetPaintColor(Rhino.ApplicationSettings.PaintColor.TextEnabled));

            chkUnifyMeshNormals.TextColor = GetLabelColor(chkUnifyMeshNormals);

            tbl.Rows.Add(rowUndo);
            tbl.Rows.Add(new TableRow(new Label()));
        }

        tbl.Rows.Add(rowBackNext);

        Content = tbl;

    }

    /// <summary>
    /// Picks the disabled or enabled text color from the control's state when called.
    /// </summary>
    private Eto.Drawing.Color GetLabelColor(Control ctrl)
    {
        if (ctrl.Enabled is false)
        {
            return EtoExtensions.ToEto(Rhino.ApplicationSettings.AppearanceSettings.GetPaintColor(Rhino.ApplicationSettings.PaintColor.TextDisabled));
        }

        return EtoExtensions.ToEto(Rhino.ApplicationSettings.AppearanceSettings.GetPaintColor(Rhino.ApplicationSettings.PaintColor.TextEnabled));
    }
  }
}
