/*
 * Converts triangles to quads in selected meshes with a live preview, then replaces the originals.
 * The command picks meshes and builds a view model seeded with persisted planarity and
 * rectangularity settings. The view model converts duplicates of the meshes and hands them to a
 * display conduit that draws their wires. Changing either value, through the panel's bindings or
 * the command-line options, raises PropertyChanged, which rebuilds the preview. Only a successful
 * dialog or command-line loop saves the settings and swaps the converted copies into the document.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI.Controls;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.UI.Forms;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Commands.Commands
{
  /// <summary>
  /// Draws the wireframes of a supplied mesh list in the overlay pass; nothing is drawn until
  /// SetPreviewMesh provides a list.
  /// </summary>
  internal class PreviewMesh : DisplayConduit
  {
    List<Mesh> m_preview_mesh_list;
    public Action UpdateFunction { get; set; }
    public Color HilightColor { get; set; } = ApplicationSettings.AppearanceSettings.SelectedObjectColor;

    public void SetPreviewMesh(List<Mesh> meshList)
    {
      // Keeps the caller's list reference, so the view model and conduit share the same list.
      m_preview_mesh_list = meshList;
    }

    // this is explicitly necessary for this conduit to appear above DrawOverlay conduits that call
    // PushModelTransform, such as Rhino's TransformTool "widget".
    protected override void DrawOverlay(DrawEventArgs e)
    {
      if (m_preview_mesh_list != null)
      {
        foreach (var mesh in m_preview_mesh_list)
          e.Display.DrawMeshWires(mesh, HilightColor);
      }
    }
  }

  internal class QuadrangulateMeshViewModel : Rhino.UI.ViewModel
  {
    readonly QuadrangulateMeshsDlg m_dlg;
    readonly PreviewMesh m_preview = new PreviewMesh();
    readonly RhinoDoc m_doc;
    readonly List<ObjRef> m_objref_list;
    /// <summary>
    /// Converted duplicates, in the same order as m_objref_list when every reference resolved to a
    /// mesh; null until UpdateView first runs.
    /// </summary>
    List<Mesh> m_preview_mesh_list;

    double m_planarity;
    double m_rectangularity;

    public double Planarity
    {
      get => m_planarity;
      set => SetProperty(value, ref m_planarity);
    }

    public double Rectangularity
    {
      get => m_rectangularity;
      set => SetProperty(value, ref m_rectangularity);
    }
    public PreviewMesh GetPreview => m_preview;
    public QuadrangulateMeshViewModel(RhinoDoc doc, ObjRef[] objRefs, double planarity, double rectangularity)
    {
      m_planarity = planarity;
      m_rectangularity = rectangularity;
      m_doc = doc;

      // 顏色overlay Preview mesh和原始mesh不一樣就換顏色
      foreach (var item in objRefs)
      {
        // Only the first match matters: the loop stops after switching, and the preview is then
        // drawn in Salmon.
        if (m_preview.HilightColor == doc.Objects.Find(item.ObjectId).Attributes.DrawColor(doc))
        {
          m_preview.HilightColor = Color.Salmon;
          break;
        }
      }

      m_objref_list = new List<ObjRef>(objRefs.Length);
      m_objref_list.AddRange(objRefs);

      m_dlg = new QuadrangulateMeshsDlg { DataContext = this };
      // Any property change, including Planarity and Rectangularity set through SetProperty,
      // recomputes the whole preview.
      PropertyChanged += (sender, e) => UpdateView();
    }

    public void UpdateView()
    {
      // The conduit is off while a new list is built, then re-enabled with one redraw at the end.
      m_doc.Objects.UnselectAll();
      m_preview.Enabled = false;
      m_preview_mesh_list = new List<Mesh>(m_objref_list.Count);
      foreach (var objref in m_objref_list)
      {
        if (objref.Mesh() != null)
        {
          // Converting a duplicate leaves the document object untouched until UpdateDoc;
          // references without a mesh are skipped, which makes the preview list shorter.
          Mesh meshPreview = objref.Mesh().DuplicateMesh();
          if (meshPreview != null)
          {
            // Planarity is in degrees and becomes radians here, e.g. 5 gives 5 × π/180 ≈ 0.0873;
            // rectangularity is passed unchanged.
            meshPreview.Faces.ConvertTrianglesToQuads((Math.PI / 180) * m_planarity, m_rectangularity);
            m_preview_mesh_list.Add(meshPreview);
          }
        }
      }
      m_preview.SetPreviewMesh(m_preview_mesh_list);
      m_preview.Enabled = true;
      m_doc.Views.Redraw();
    }

    public void UpdateDoc()
    {
      // Replacement pairs lists by index, so it happens only when every reference produced a
      // preview; otherwise no object is replaced but the views still redraw.
      if (m_objref_list.Count == m_preview_mesh_list.Count)
      {
        for (int i = 0, count = m_objref_list.Count; i < count; i++)
        {
          m_doc.Objects.Replace(m_objref_list[i].ObjectId, m_preview_mesh_list[i]);
        }
      }
      m_doc.Views.Redraw();
    }

    public Result Dialog()
    {
      var dialog = new CommandDialog
      {
        Title = Localization.LocalizeString("Quadrangulate Mesh", 2976),
        Content = m_dlg
      };

      // Whatever the dialog returns, the conduit is then disabled so the preview wires disappear.
      var rc = dialog.ShowSemiModal(m_doc, RhinoEtoApp.MainWindow);
      m_preview.Enabled = false;
      m_doc.Views.Redraw();
      return rc;
    }


    public Result CommandLine()
    {
      Result rc = Result.Success;
      var go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Press Enter when done", 597));
      go.AcceptNothing(true);
      UpdateView();
      while (rc == Result.Success)
      {
        go.ClearCommandOptions();
        // Options are rebuilt each pass so they show the latest values; both are limited to 0–180,
        // matching the dialog's editors.
        var plan_option = new OptionDouble(Planarity, 0.0, 180.0);
        var recta_option = new OptionDouble(Rectangularity, 0.0, 180.0);

        var plan_index = go.AddOptionDouble(Localization.LocalizeCommandOptionValue("Planarity", 1965), ref plan_option);
        var recta_index = go.AddOptionDouble(Localization.LocalizeCommandOptionValue("Rectangularity", 1966), ref recta_option);

        var get_rc = go.Get();

        // Enter is a Success here, so the caller commits the previews.
        rc = get_rc == GetResult.Nothing ? Result.Success : go.CommandResult();

        if (rc == Result.Success)
        {
          if (get_rc == GetResult.Option && go.Option() != null)
          {
            if (plan_index == go.Option().Index)
            {
              // Assigning the property raises PropertyChanged, so the preview is recomputed before
              // the next prompt.
              Planarity = plan_option.CurrentValue;
            }
            else if (recta_index == go.Option().Index)
            {
              Rectangularity = recta_option.CurrentValue;
            }
          }
          else if (get_rc == GetResult.Nothing)
          {
            break;
          }
          else if (get_rc == GetResult.Cancel)
          {
            break;
          }
        }
      }
      // A non-success result from CommandResult, such as a cancel, ends the loop and is returned,
      // so the caller leaves the document unchanged.
      m_preview.Enabled = false;
      m_doc.Views.Redraw();
      return rc;
    }
  }

  internal class QuadrangulateMeshsDlg : Panel
  {
    readonly NumericUpDownByOrderOfMagnitude m_increment_edit = new NumericUpDownByOrderOfMagnitude();
    readonly NumericUpDownWithUnitParsing m_planarity_edit = new NumericUpDownWithUnitParsing(true);
    /// <summary>
    /// 精度組態
    /// </summary>
    public QuadrangulateMeshsDlg()
    {
      // The increment editor starts at 1 and is copied into both value editors as their step, now
      // and on every change.
      m_increment_edit.SetBaseValue(1);

      m_planarity_edit.BindDataContext(c => c.Value, (QuadrangulateMeshViewModel m) => m.Planarity);
      m_planarity_edit.DecimalPlaces = 5;
      m_planarity_edit.MinValue = 0;
      m_planarity_edit.MaxValue = 180;
      m_planarity_edit.Increment = m_increment_edit.Value;

      var rectangularity_edit = new NumericUpDownWithUnitParsing(true);
      rectangularity_edit.BindDataContext(c => c.Value, (QuadrangulateMeshViewModel m) => m.Rectangularity);
      rectangularity_edit.DecimalPlaces = 5;
      rectangularity_edit.MinValue = 0;
      rectangularity_edit.MaxValue = 180;
      rectangularity_edit.Increment = m_increment_edit.Value;

      m_increment_edit.ValueChanged += (sender, args) =>
      {
        m_planarity_edit.Increment = m_increment_edit.Value;
      };
      m_increment_edit.ValueChanged += (sender, args) =>
      {
        rectangularity_edit.Increment = m_increment_edit.Value;
      };

      var table = new TableLayout
      {
        Spacing = RhinoLayout.Spacing()
      };

      table.Rows.Add(new TableRow
      (
        new TableCell(new Label { Text = Localization.LocalizeString("Planarity", 492), VerticalAlignment = VerticalAlignment.Center }),
        new TableCell(m_planarity_edit, true)
      ));
      table.Rows.Add(new TableRow
      (
        new TableCell(new Label { Text = Localization.LocalizeString("Rectangularity", 600), VerticalAlignment = VerticalAlignment.Center }),
        new TableCell(rectangularity_edit)
      ));
      table.Rows.Add(new TableRow
      (
        new TableCell(new Label { Text = Localization.LocalizeString("Increment", 601), VerticalAlignment = VerticalAlignment.Center }),
     new TableCell(m_increment_edit)
      ));
      Content = table;
    }

    public NumericUpDownWithUnitParsing Planarity_edit
    {
      get
      {
        return m_planarity_edit;
      }
    }

    internal NumericUpDownByOrderOfMagnitude IncrementEdit
    {
      get
      {
        return m_increment_edit;
      }
    }
  }

  public class QuadrangulateMeshCommand : Rhino.Commands.Command
  {
    public override string EnglishName => LOC.COMMANDNAME("QuadrangulateMesh");
    public double Planarity
    {
      get
      {
        // Persisted in the command's settings, defaulting to 5 degrees planarity and 2
        // rectangularity when nothing is saved.
        return Settings.GetDouble("Planarity", 5.0);
      }
      set
      {
        Settings.SetDouble("Planarity", value);
      }
    }
    public double Rectangularity
    {
      get
      {
        return Settings.GetDouble("Rectangularity", 2.0);
      }
      set
      {
        Settings.SetDouble("Rectangularity", value);
      }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select meshes", 605));
      go.GeometryFilter = ObjectType.Mesh;
      // At least one mesh is required with no upper limit; any other outcome cancels the command.
      if (go.GetMultiple(1, 0) == GetResult.Object && go.Objects().Length > 0)
      {
        doc.Objects.UnselectAll();
        doc.Views.Redraw();
      }
      else
        return Result.Cancel;

      var view_model = new QuadrangulateMeshViewModel(doc, go.Objects(), Planarity, Rectangularity);
      view_model.UpdateView();
      var rc = (mode == RunMode.Scripted) ? view_model.CommandLine() : view_model.Dialog();
      if (rc != Result.Success)
        return rc;
      // Reached only on success, so an early return leaves both the settings and the meshes
      // unchanged.
      Planarity = view_model.Planarity;
      Rectangularity = view_model.Rectangularity;
      view_model.UpdateDoc();
      return rc;
    }
  }
}
