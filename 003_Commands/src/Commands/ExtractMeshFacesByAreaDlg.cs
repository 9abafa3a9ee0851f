/*
 * Finds the faces of one mesh whose area lies between two limits and shows them as highlight
 * lines, letting the user adjust the limits from a dialog panel or from command-line options. The
 * view-model owns the limits, the mode and the shared face index list. Every property change
 * raised through SetProperty calls UpdateView, which rebuilds the list and the highlights. The
 * panel binds its numeric editors to the view-model limits and routes its pick buttons and check
 * boxes back to view-model methods and the Mode property. Face areas come from Heron's formula,
 * with quads split into two triangles.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands
{
  class ExtractMeshFacesByAreaViewModel : ViewModel
  {
    readonly ExtractMeshFacesByAreaDlg m_dlg;
    readonly RhinoDoc m_doc;
    readonly Mesh m_mesh;
    /// <summary>
    /// Shared with the caller, which reads it after the dialog closes; MakeAreaFaceList clears and
    /// refills it on every update.
    /// </summary>
    readonly List<int> m_index_array;

    CommandMode m_mode;
    public CommandMode Mode
    {
      get { return m_mode; }
      set { SetProperty<CommandMode>(value, ref m_mode, nameof(Mode)); }
    }

    double m_greater_than_face_area;
    double m_less_than_face_area;

    public double GreaterThanFaceArea
    {
      get { return m_greater_than_face_area; }
      set
      { SetProperty(value, ref m_greater_than_face_area, nameof(GreaterThanFaceArea)); }
    }

    public double LessThanFaceArea
    {
      get { return m_less_than_face_area; }
      set
      { SetProperty(value, ref m_less_than_face_area, nameof(LessThanFaceArea)); }
    }

    /// <summary>
    /// Highlight geometry for the matching faces. It is switched off before picks and after the
    /// dialog or option loop ends, and it is handed to AddDisplayLinesToDoc in Border mode.
    /// </summary>
    private readonly HilightMesh m_hilights = new HilightMesh();

    public ExtractMeshFacesByAreaViewModel(RhinoDoc doc, Mesh mesh, List<int> idxArray, CommandMode mode, double greaterThanFaceArea = -1.0, double lessThanFaceArea = -1.0)
    {
      Mode = mode;
      m_doc = doc;
      m_index_array = idxArray;
      m_mesh = mesh;
      // A negative limit means there is no usable stored value, so both limits are recomputed from
      // the mesh even if only one is negative. These assignments run before the PropertyChanged
      // handler is attached, so no UpdateView happens yet; the command calls it explicitly.
      if (0.0 > greaterThanFaceArea || 0.0 > lessThanFaceArea)
        GetStartingAreas();
      else
      {
        m_greater_than_face_area = greaterThanFaceArea;
        m_less_than_face_area = lessThanFaceArea;
      }

      // GetIncrement derives the editor step from the midpoint of the two limits.
      var starting_increment = ExtractMeshFacesByEdgeLengthViewModel.GetIncrement((GreaterThanFaceArea + LessThanFaceArea) / 2.0);
      m_dlg = new ExtractMeshFacesByAreaDlg(mode, starting_increment)
      {
        DataContext = this
      };

      // Any property change, Mode included, rebuilds the face list and the highlights.
      PropertyChanged += (sender, e) =>
      {
        UpdateView();
      };
    }

    public Result AddDisplayLinesToDoc(Rhino.DocObjects.ObjectAttributes attribs)
    {
      return ExtractMeshFacesByDraftAngleViewModel.AddDisplayLinesToDoc(attribs, m_doc, m_hilights, true);
    }

    /// <summary>
    /// Averages the area of about ten evenly spaced sample faces and sets the limits ten percent
    /// either side of that average. For 25 faces the step is 2, so faces 0, 2, ..., 24 give 13
    /// samples, and an average of 5 yields limits 4.5 and 5.5. With no faces, both limits become 0.
    /// </summary>
    public void GetStartingAreas()
    {
      double starting_face_area = 0.0;
      int count = m_mesh.Faces.Count;
      int step = count / 10;
      if (1 > step) step = 1;
      int full_step_count = 0;
      int i = 0;
      while (i < count)
      {
        starting_face_area += GetFaceArea(m_mesh, i);
        full_step_count++;
        i += step;
      }
      // With a single sample the sum already is the average.
      if (1 < full_step_count)
        starting_face_area /= (double)full_step_count;
      LessThanFaceArea = starting_face_area + (starting_face_area / 10.0);
      GreaterThanFaceArea = starting_face_area - (starting_face_area / 10.0);
    }

    /// <summary>
    /// Both bounds are inclusive; if the lower limit exceeds the upper one, the list ends up empty.
    /// </summary>
    void MakeAreaFaceList()
    {
      if (null == m_mesh) return;
      m_index_array.Clear();

      int i;
      int count = m_mesh.Faces.Count;
      double greater_that_area = GreaterThanFaceArea;
      double less_that_area = LessThanFaceArea;
      for (i = 0; i < count; i++)
      {
        double face_area = GetFaceArea(m_mesh, i);
        if (face_area <= less_that_area && face_area >= greater_that_area)
        {
          m_index_array.Add(i);
        }
      }
    }

    /// <summary>
    /// Heron's formula from the three edge lengths: for a 3-4-5 triangle, s is 6 and 6*3*2*1 = 36,
    /// giving an area of 6.
    /// </summary>
    double CalcTriangleArea(Point3d a, Point3d b, Point3d c)
    {
      double edge_a = a.DistanceTo(b);
      double edge_b = b.DistanceTo(c);
      double edge_c = c.DistanceTo(a);

      double s = (edge_a + edge_b + edge_c) / 2;
      double squared_area = s * (s - edge_a) * (s - edge_b) * (s - edge_c);
      // Rounding can make the product slightly negative for a degenerate triangle, so that case is
      // treated as zero area instead of taking a square root.
      if (0.0 > squared_area) return 0.0;
      return Math.Sqrt(squared_area);
    }

    /// <summary>
    /// A quad is split along the A–C diagonal into triangles ABC and ACD; for a triangle only ABC
    /// is used, and the fourth vertex that is read goes unused.
    /// </summary>
    public double GetFaceArea(Mesh mesh, int faceIndex)
    {
      double area;
      MeshFace face = mesh.Faces.GetFace(faceIndex);
      Point3d pt1 = mesh.Vertices.Point3dAt(face.A);
      Point3d pt2 = mesh.Vertices.Point3dAt(face.B);
      Point3d pt3 = mesh.Vertices.Point3dAt(face.C);
      Point3d pt4 = mesh.Vertices.Point3dAt(face.D);
      if ( face.IsTriangle )
      {
        area = CalcTriangleArea(pt1, pt2, pt3);
      }
      else
      {
        area = CalcTriangleArea(pt1, pt2, pt3) + CalcTriangleArea(pt1, pt3, pt4);
      }
      return area;
    }

    /// <summary>
    /// Lets the user pick a mesh face, or type a number for types 0 and 1, and writes the result to
    /// a limit. Type 0 sets the lower limit, type 1 the upper limit, and type 2 sets both to ten
    /// percent around the value, so 2.0 gives 1.8 and 2.2. Each limit assignment triggers
    /// UpdateView through PropertyChanged, which turns the highlights back on. Returns false when
    /// nothing usable was picked.
    /// </summary>
    public bool GetFaceArea(bool bAcceptNumber, int type)
    {
      m_hilights.Enabled = false;
      m_doc.Views.Redraw();
      Rhino.Input.Custom.GetObject go = new Rhino.Input.Custom.GetObject();
      // Typed numbers are offered only for the single-limit types; type 2 needs a picked face.
      if (bAcceptNumber && 2 > type)
      {
        go.AcceptNumber(true, true);
        switch(type)
        {
          case 0: // GreaterThan
            go.SetDefaultNumber(GreaterThanFaceArea);
            break;
          case 1: // LessThan
            go.SetDefaultNumber(LessThanFaceArea);
            break;
          default:
            return false;
        }
      }


      go.SetCommandPrompt(Localization.LocalizeString("Select mesh face", 297));
      go.GeometryFilter = Rhino.DocObjects.ObjectType.MeshFace;
      Rhino.Input.GetResult res = go.Get();

      if ( Rhino.Input.GetResult.Number == res )
      {
        double num = go.Number();
        switch(type)
        {
          case 0: // GreaterThan
            GreaterThanFaceArea = num;
            break;
          case 1: // LessThan
            LessThanFaceArea = num;
            break;
          case 2: // Range
            LessThanFaceArea = num + (num / 10.0);
            GreaterThanFaceArea = num - (num / 10.0);
            break;
          default:
            return false;
        }
      }
      else
      {
        // The pick must be a mesh face component; its index picks the face measured on that
        // object's own mesh.
        if ( 1 > go.Objects().Length || Rhino.Geometry.ComponentIndexType.MeshFace != go.Objects()[0].GeometryComponentIndex.ComponentIndexType )
          return false;
        Mesh mesh = go.Objects()[0].Mesh();
        if (null == mesh) return false;
        double area = GetFaceArea(mesh, go.Objects()[0].GeometryComponentIndex.Index);
        switch(type)
        {
          case 0: // GreaterThan
            GreaterThanFaceArea = area;
            break;
          case 1: // LessThan
            LessThanFaceArea = area;
            break;
          case 2: // Range
            LessThanFaceArea = area + (area / 10.0);
            GreaterThanFaceArea = area - (area / 10.0);
            break;
          default:
            return false;
        }
      }
      return true;
    }

    /// <summary>
    /// Clears the document selection, rebuilds the face list, shows its count on the prompt and
    /// rebuilds the highlight lines for the current Mode, so the border or face display follows
    /// mode changes.
    /// </summary>
    public void UpdateView()
    {
      m_doc.Objects.UnselectAll();
      m_hilights.Enabled = false;
      MakeAreaFaceList();
      RhinoApp.SetCommandPrompt(string.Format(Localization.LocalizeString("Selected {0} faces", 338), m_index_array.Count));
      m_hilights.MakeFaceLines(m_mesh, m_index_array, Mode);
      m_hilights.Enabled = true;
      m_doc.Views.Redraw();
    }

    /// <summary>
    /// The title and default button text follow Mode; the border and copy modes share the extract
    /// wording.
    /// </summary>
    public Result Dialog()
    {
      string title;
      string button_text;
      switch (Mode)
      {
        case CommandMode.Collapse:
          title = Localization.LocalizeString("Collapse Mesh Faces by Area", 528);
          button_text = Localization.LocalizeString("Collapse", 340);
          break;
        case CommandMode.SelectFaces:
          title = Localization.LocalizeString("Select Mesh Faces by Area", 527);
          button_text = Localization.LocalizeString("Select", 620);
          break;
        default:
          title = Localization.LocalizeString("Extract Mesh Faces by Area", 529);
          button_text = Localization.LocalizeString("Extract", 334);
          break;
      }

      CommandDialog cd = new CommandDialog {
        Title = title,
        Content = m_dlg,
        DefaultButton =
        {
          Text = button_text
        }
      };

      // RunCommand checks this result before acting; the highlights are turned off whatever it is.
      var rc = cd.ShowSemiModal(m_doc, RhinoEtoApp.MainWindow);
      m_hilights.Enabled = false;
      m_doc.Views.Redraw();

      return rc;
    }

    /// <summary>
    /// Repeats an option prompt until Enter, a cancel or a failure. Each pass re-adds the options
    /// so their shown values match the current limits, written in the invariant culture. The border
    /// and copy toggles appear only outside the select and collapse modes, and the copy toggle is
    /// hidden while border-only is on.
    /// </summary>
    public Result CommandLine()
    {
      Result rc = Result.Success;
      bool b_only_want_the_border = (CommandMode.Border == Mode);
      // These two modes get no toggles, so their Mode cannot change in this loop.
      bool b_only_want_faces = (CommandMode.SelectFaces == Mode || CommandMode.Collapse == Mode);
      bool b_want_to_extract_a_copy = (CommandMode.CopyFaces == Mode);

      Rhino.Input.Custom.GetOption go = new Rhino.Input.Custom.GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Press Enter when done", 339));
      go.AcceptNothing(true);
      while (Result.Success == rc)
      {
        go.ClearCommandOptions();
        int greater_index = go.AddOption(Localization.LocalizeCommandOptionName("SelectFacesLargerThan", 348), GreaterThanFaceArea.ToString(System.Globalization.CultureInfo.InvariantCulture));
        int less_index = go.AddOption(Localization.LocalizeCommandOptionName("SelectFacesSmallerThan", 349), LessThanFaceArea.ToString(System.Globalization.CultureInfo.InvariantCulture));
        int range_index = go.AddOption(Localization.LocalizeCommandOptionName("SetRangeFromFace", 350));
        int border_index = -1;
        int copy_index = -1;

        Rhino.Input.Custom.OptionToggle border_option = new Rhino.Input.Custom.OptionToggle(b_only_want_the_border, Localization.LocalizeCommandOptionValue("No", 548), Localization.LocalizeCommandOptionValue("Yes", 555));
        Rhino.Input.Custom.OptionToggle copy_option = new Rhino.Input.Custom.OptionToggle(b_want_to_extract_a_copy, Localization.LocalizeCommandOptionName("No", 351), Localization.LocalizeCommandOptionName("Yes", 352));

        if ( !b_only_want_faces )
        {
          border_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("BorderOnly", 359), ref border_option);
          if (!b_only_want_the_border)
            copy_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("MakeCopy", 360), ref copy_option);
        }

        Rhino.Input.GetResult gr = go.Get();
        // Enter ends the loop with the limits as they are.
        rc = Rhino.Input.GetResult.Nothing == gr ? Result.Success : go.CommandResult();

        if ( Result.Success == rc )
        {
          if (Rhino.Input.GetResult.Option == gr && null != go.Option())
          {
            if (greater_index == go.Option().Index)
              GetFaceArea(true, 0);
            else if (less_index == go.Option().Index)
              GetFaceArea(true, 1);
            else if (range_index == go.Option().Index)
              GetFaceArea(false, 2);
            else if ( border_index == go.Option().Index)
            {
              b_only_want_the_border = border_option.CurrentValue;
              // Turning border-only on or off always clears the copy choice.
              b_want_to_extract_a_copy = false;
              Mode = b_only_want_the_border ? CommandMode.Border : CommandMode.Extract; // the toggle value sets the mode
            }
            else if (copy_index == go.Option().Index)
            {
              b_want_to_extract_a_copy = copy_option.CurrentValue;
              Mode = b_want_to_extract_a_copy ? CommandMode.CopyFaces : CommandMode.Extract; // the toggle value sets the mode
            }
          }
          else if (Rhino.Input.GetResult.Cancel == gr || Rhino.Input.GetResult.Nothing == gr)
            break;
        }
      }
      // The face list stays filled for the caller; only the highlights are turned off.
      m_hilights.Enabled = false;
      m_doc.Views.Redraw();
      return rc;
    }
  }
  /// <summary>
  /// Dialog content with three rows of limit editors and pick buttons, plus border and copy check
  /// boxes for the extract family of modes. Its DataContext is the view-model, which the
  /// view-model's constructor sets.
  /// </summary>
  class ExtractMeshFacesByAreaDlg : Panel
  {
    public ExtractMeshFacesByAreaDlg(CommandMode mode, double startingIncrement)
    {
      {        
        var increment_edit = new NumericUpDownByOrderOfMagnitude();
        // One increment editor sets the step of both area editors and updates them whenever it
        // changes.
        increment_edit.SetBaseValue(startingIncrement);

        var greater_than_face_area_label = new Label { Text=Localization.LocalizeString("Select faces larger than", 436), VerticalAlignment=VerticalAlignment.Center };

        // Picking the smallest wanted face sets the lower limit, so this button sits on the
        // larger-than row.
        var pick_large_button = new Button { Text = Localization.LocalizeString("Select smallest face", 302) };
        pick_large_button.Click += (sender, e) =>
        {   
          this.PushPickButton((s, e2) => SelectGreaterFace());
        };

        var greater_than_face_area_edit = new NumericUpDownWithUnitParsing(true);
        // Bound to the view-model limit, so edits trigger UpdateView and picked values show up in
        // the editor; MinValue 0 blocks negative entries.
        greater_than_face_area_edit.BindDataContext(c => c.Value, (ExtractMeshFacesByAreaViewModel m) => m.GreaterThanFaceArea);
        greater_than_face_area_edit.DecimalPlaces = 6;
        greater_than_face_area_edit.MinValue = 0;
        greater_than_face_area_edit.Increment = increment_edit.Value;
        increment_edit.ValueChanged += (sender, args) =>
        {
          greater_than_face_area_edit.Increment = increment_edit.Value;
        };

        var less_than_face_area_label = new Label { Text= Localization.LocalizeString("Select faces smaller than", 463), VerticalAlignment=VerticalAlignment.Center };

        // Picking the largest wanted face sets the upper limit.
        var pick_small_button = new Button { Text= Localization.LocalizeString("Select largest face", 304) };
        pick_small_button.Click += (sender, e) =>
        {
          this.PushPickButton((s, e2) => SelectLessFace());
        };

        var less_than_face_area_edit = new NumericUpDownWithUnitParsing(true);
        less_than_face_area_edit.BindDataContext(c => c.Value, (ExtractMeshFacesByAreaViewModel m) => m.LessThanFaceArea);
        less_than_face_area_edit.DecimalPlaces = 6;
        less_than_face_area_edit.MinValue = 0;
        less_than_face_area_edit.Increment = increment_edit.Value;
        increment_edit.ValueChanged += (sender, args) =>
        {
          less_than_face_area_edit.Increment = increment_edit.Value;
        };

        var increment_label = new Label { Text=Localization.LocalizeString("Increment", 464), VerticalAlignment=VerticalAlignment.Center };

        var pick_range_button = new Button { Text= Localization.LocalizeString("Set range from face", 306) };
        pick_range_button.Click += (sender, e) =>
        {
          this.PushPickButton((s, e2) => SelectFaceRange());
        };

        var spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Tiny);
        var layout = new TableLayout
        {
          Spacing = spacing,
          Rows =
          {
            new TableRow(greater_than_face_area_label, new TableCell(greater_than_face_area_edit, true), pick_large_button),
            new TableRow(less_than_face_area_label, less_than_face_area_edit, pick_small_button),
            new TableRow(increment_label, increment_edit, pick_range_button),
          }
        };

        TableLayout check_layout = null;
        // Both boxes always exist so that ModeChanged can read them, but they are labelled, wired
        // and shown only for the extract, border and copy modes.
        m_border_only_check = new CheckBox();
        m_make_copy_box = new CheckBox();
        if (CommandMode.Extract == mode || CommandMode.Border == mode || CommandMode.CopyFaces == mode)
        {
          m_border_only_check.Text = Localization.LocalizeString("Border only", 675);
          m_border_only_check.Checked = CommandMode.Border == mode;
          m_border_only_check.CheckedChanged += (sender, e) =>
          {
            ModeChanged();
          };

          m_make_copy_box.Text = Localization.LocalizeString("Extract a copy", 676);
          m_make_copy_box.Checked = CommandMode.CopyFaces == mode;
          m_make_copy_box.CheckedChanged += (sender, e) =>
          {
            ModeChanged();
          };

          // Border mode starts with the copy box disabled, matching what ModeChanged does when
          // border is checked.
          if (CommandMode.Border == mode)
            m_make_copy_box.Enabled = false;

          check_layout = new TableLayout
          {
            Spacing = spacing,
            Rows =
            {
              new TableRow(new TableCell(m_border_only_check, false), null),
              new TableRow(new TableCell(m_make_copy_box, false), null),
            }
          };
        }
        Content = new StackLayout {
          Spacing = 2 * spacing.Height,
          HorizontalContentAlignment=HorizontalAlignment.Stretch,
          Items = {layout}
        };
        // The check boxes are added below the limit rows only when they were set up.
        if (null != check_layout)
          ((StackLayout)Content).Items.Add(check_layout);
      }
    }
    /// <summary>
    /// Each pick handler does nothing when the DataContext is not the view-model.
    /// </summary>
    public void SelectGreaterFace()
    {
      (DataContext as ExtractMeshFacesByAreaViewModel)?.GetFaceArea(false, 0);
    }

    public void SelectLessFace()
    {
      (DataContext as ExtractMeshFacesByAreaViewModel)?.GetFaceArea(false, 1);
    }

    public void SelectFaceRange()
    {
      (DataContext as ExtractMeshFacesByAreaViewModel)?.GetFaceArea(false, 2);
    }

    /// <summary>
    /// Maps the two boxes to Mode: a checked border box wins and clears and disables the copy box,
    /// and otherwise the copy box chooses between CopyFaces and Extract. Clearing the copy box
    /// raises CheckedChanged, which runs this method again and reaches Border again. Setting
    /// vm.Mode triggers UpdateView.
    /// </summary>
    private void ModeChanged()
    {
      if (DataContext is ExtractMeshFacesByAreaViewModel vm)
      {
        if (m_border_only_check.Checked.GetValueOrDefault()) // just border
        {
          vm.Mode = CommandMode.Border;
          m_make_copy_box.Enabled = false;
          m_make_copy_box.Checked = false;
        }
        else // Extract
        {
          m_make_copy_box.Enabled = true;
          vm.Mode = m_make_copy_box.Checked.GetValueOrDefault() ? CommandMode.CopyFaces : CommandMode.Extract;
        }
      }
    }

    readonly CheckBox m_border_only_check;
    readonly CheckBox m_make_copy_box;
  }
}
