/*
 * Lets the user pick a length threshold and highlights, live, the mesh faces (or, in Collapse
 * mode, the topology edges) whose edge lengths are at or above it, or at or below it. The view
 * model owns the mesh, a caller-supplied index list and a HilightMesh. The Eto panel binds its
 * numeric editor and radio list to EdgeLength and GreaterThan. Any property change raises
 * PropertyChanged, which calls UpdateView to refill the list and redraw the highlight. Either
 * Dialog or CommandLine drives the interaction, and both hide the highlight on exit, leaving the
 * last selection in the caller's list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

namespace Commands.Commands
{
  /// <summary>
  /// State shared by the dialog panel and the command-line loop; Mode chooses between face output
  /// and edge output and tells Extract, Border and CopyFaces apart.
  /// </summary>
  class ExtractMeshFacesByEdgeLengthViewModel : ViewModel
  {
    /// <summary>
    /// Display helper for the current selection; it is switched off while picking and on exit, and
    /// switched back on only by UpdateView.
    /// </summary>
    readonly HilightMesh m_hilights = new HilightMesh();

    readonly ExtractMeshFacesByEdgeLengthDlg m_dlg;
    readonly RhinoDoc m_doc;
    readonly Mesh m_mesh;
    /// <summary>
    /// Owned by the caller and cleared on every rebuild; it holds face indices in face modes and
    /// topology edge indices in Collapse mode.
    /// </summary>
    readonly List<int> m_index_array;
    double m_edge_length = 0;
    CommandMode m_mode;
    public CommandMode Mode
    {
      get { return m_mode; }
      set { SetProperty(value, ref m_mode); }
    }

    public double EdgeLength
    {
      get { return m_edge_length; }
      set { SetProperty(value, ref m_edge_length); }
    }

    bool m_greater_than = false;
    /// <summary>
    /// Exposed as 0/1 so it can bind to a radio list's SelectedIndex, where index 0 is "Shorter"
    /// and 1 is "Longer"; any nonzero value sets true.
    /// </summary>
    public int GreaterThan
    {
      get { return m_greater_than ? 1 : 0; }
      set { SetProperty(value != 0, ref m_greater_than); }
    }

    /// <summary>
    /// A negative edgelength (the default -1) means "derive one from the mesh"; the panel is built
    /// after that so its increment matches the starting length.
    /// </summary>
    public ExtractMeshFacesByEdgeLengthViewModel(RhinoDoc doc, Mesh mesh, List<int> idxArray, bool greaterThan, CommandMode mode, double edgelength = -1)
    {
      m_greater_than = greaterThan;
      m_doc = doc;
      m_index_array = idxArray;
      m_mesh = mesh;
      m_edge_length = 0 > edgelength ? GetStartingEdgeLength() : edgelength;
      Mode = mode;
      m_dlg = new ExtractMeshFacesByEdgeLengthDlg(Mode, GetIncrement(m_edge_length))
      {
        DataContext = this
      };

      // The handler is attached only after the Mode assignment, so construction itself never
      // triggers UpdateView.
      PropertyChanged += delegate(object sender, System.ComponentModel.PropertyChangedEventArgs e)
      {
        UpdateView();
      };
    }

    /// <summary>
    /// Returns the power of ten at or below |input|, e.g. 0.37 gives log10 -0.43, floored to -1, so
    /// 0.1; 250 gives 100. A near-zero input is treated as 10, and if the resulting power is itself
    /// below ZeroTolerance, 0.01 is returned instead.
    /// </summary>
    public static double GetIncrement(double input)
    {
      var abs = Math.Abs(input);
      if (RhinoMath.ZeroTolerance > abs)
        abs = 10;
      abs = Math.Log10(abs);
      abs = Math.Floor(abs);
      abs = Math.Pow(10, abs);
      if (Math.Abs(abs) < RhinoMath.ZeroTolerance)
        return 0.01;
      return abs;
    }

    /// <summary>
    /// Averages roughly ten evenly spaced edge lengths, e.g. 95 edges give step 9 and samples at 0,
    /// 9, …, 90 (11 edges). A mesh with no edges yields 0.
    /// </summary>
    public double GetStartingEdgeLength()
    {
      double rc = 0.0;
      int edge_count = m_mesh.TopologyEdges.Count;
      int step = edge_count / 10;
      if (step < 1)
        step = 1;
      int count = 0;
      for (int i = 0; i < edge_count; i += step)
      {
        rc += m_mesh.TopologyEdges.EdgeLine(i).Length;
        count++;
      }
      if (count > 1)
        rc /= count;
      return rc;
    }

    /// <summary>
    /// A face is listed once, as soon as any one of its edges passes the test; the inner loop stops
    /// at the first match through used[i]. Both comparisons are inclusive, so an edge exactly at
    /// the threshold matches in either direction.
    /// </summary>
    void MakeEdgeLengthFaceList()
    {
      if (null == m_mesh)
        return;

      m_index_array.Clear();
      int count = m_mesh.Faces.Count;
      bool[] used = new bool[count];
      for (int i = 0; i < count; i++)
      {
        if (used[i])
          continue;
        int[] edges = m_mesh.TopologyEdges.GetEdgesForFace(i);
        for (int j = 0; j < edges.Length && !used[i]; j++)
        {
          var edge_line = m_mesh.TopologyEdges.EdgeLine(edges[j]);
          double len = edge_line.Length;
          if (m_greater_than)
          {
            if (len >= m_edge_length)
            {
              m_index_array.Add(i);
              used[i] = true;
            }
          }
          else
          {
            if (len <= m_edge_length)
            {
              m_index_array.Add(i);
              used[i] = true;
            }
          }
        }
      }
    }

    /// <summary>
    /// Lists topology edge indices rather than faces, using the same inclusive comparison as the
    /// face version.
    /// </summary>
    void MakeEdgeList()
    {
      if (null == m_mesh)
        return;

      m_index_array.Clear();
      int count = m_mesh.TopologyEdges.Count;
      for (int i = 0; i < count; i++)
      {
        var edge_line = m_mesh.TopologyEdges.EdgeLine(i);
        double len = edge_line.Length;
        if (m_greater_than)
        {
          if (len >= m_edge_length)
            m_index_array.Add(i);
        }
        else
        {
          if (len <= m_edge_length)
            m_index_array.Add(i);
        }
      }
    }

    /// <summary>
    /// Hides the highlight so the picked edge is visible. It returns false with NaN if nothing is
    /// picked, the pick is not a topology edge, or it has no mesh. The edge may belong to any mesh,
    /// not only m_mesh.
    /// </summary>
    public bool GetEdgeLength(out double length)
    {
      m_hilights.Enabled = false;
      m_doc.Views.Redraw();
      length = double.NaN;
      GetObject go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select edge", 239));
      go.GeometryFilter = ObjectType.MeshEdge;
      go.Get();
      if (1 > go.Objects().Length)
        return false;
      if (ComponentIndexType.MeshTopologyEdge != go.Objects()[0].GeometryComponentIndex.ComponentIndexType)
        return false;
      Mesh mesh = go.Objects()[0].Mesh();
      if (null == mesh)
        return false;
      int edge_index = go.Objects()[0].GeometryComponentIndex.Index;
      length = mesh.TopologyEdges.EdgeLine(edge_index).Length;
      return true;
    }

    /// <summary>
    /// Hands this view's highlight geometry to the draft-angle view model's shared helper.
    /// </summary>
    public Result AddDisplayLinesToDoc(ObjectAttributes attribs)
    {
      return ExtractMeshFacesByDraftAngleViewModel.AddDisplayLinesToDoc(attribs, m_doc, m_hilights, true);
    }

    /// <summary>
    /// Clears the document selection, rebuilds the index list for the current Mode, reports its
    /// count on the prompt and regenerates the highlight lines before showing them again.
    /// </summary>
    public void UpdateView()
    {
      m_doc.Objects.UnselectAll();
      m_hilights.Enabled = false;
      if (CommandMode.Collapse == Mode)
      {
        MakeEdgeList();
        RhinoApp.SetCommandPrompt(String.Format(Localization.LocalizeString("Selected {0} edges", 293), m_index_array.Count));
        m_hilights.MakeEdgeLines(m_mesh, m_index_array, true);
      }
      else
      {
        MakeEdgeLengthFaceList();
        RhinoApp.SetCommandPrompt(String.Format(Localization.LocalizeString("Selected {0} faces", 323), m_index_array.Count));
        m_hilights.MakeFaceLines(m_mesh, m_index_array, Mode);
      }
      m_hilights.Enabled = true;
      m_doc.Views.Redraw();
    }
    /// <summary>
    /// The default branch covers Extract, Border and CopyFaces. The highlight is turned off after
    /// the semi-modal dialog closes, whatever its result.
    /// </summary>
    public Result Dialog()
    {
      string title, button;
      switch (Mode)
      {
        case CommandMode.SelectFaces:
          title = Localization.LocalizeString("Select Mesh Faces by Edge Length", 530);
          button = Localization.LocalizeString("Select", 622);
          break;
        case CommandMode.Collapse:
          title = Localization.LocalizeString("Collapse Mesh Faces by Edge Length", 569);
          button = Localization.LocalizeString("Collapse", 494);
          break;
        default:
          title = Localization.LocalizeString("Extract Mesh Faces by Edge Length", 602);
          button = Localization.LocalizeString("Extract", 493);
          break;
      }

      var dlg = new Rhino.UI.Forms.CommandDialog
      {
        Title = title,
        Content = m_dlg
      };
      dlg.DefaultButton.Text = button;

      var rc = dlg.ShowSemiModal(m_doc, RhinoEtoApp.MainWindow);

      m_hilights.Enabled = false;
      m_doc.Views.Redraw();
      return rc;
    }
    /// <summary>
    /// Options are rebuilt on every pass so that toggles show the current state and the option set
    /// follows Mode changes made in earlier passes.
    /// </summary>
    public Result CommandLine()
    {
      Result rc = Result.Nothing;

      bool border = CommandMode.Border == Mode;
      // SelectFaces and Collapse get neither BorderOnly nor MakeCopy.
      bool select = CommandMode.SelectFaces == Mode || CommandMode.Collapse == Mode;
      bool copy   = CommandMode.CopyFaces == Mode;

      var gm = new GetOption();
      gm.AcceptNothing(true);
      gm.AcceptNumber(true, false);
      while (Result.Nothing == rc)
      {
        gm.ClearCommandOptions();
        gm.SetCommandPrompt( Localization.LocalizeString("Press Enter when done", 240));

        // False maps to the "Shorter" value and true to "Longer", the same as m_greater_than.
        var longerThanEdgeLength = new OptionToggle(m_greater_than, Localization.LocalizeCommandOptionValue("ShorterThanEdgeLength", 568), Localization.LocalizeCommandOptionValue("LongerThanEdgeLength", 661));
        if (CommandMode.Collapse == Mode)
          gm.AddOptionToggle(Localization.LocalizeCommandOptionName("SelectEdges", 366), ref longerThanEdgeLength);
        else
          gm.AddOptionToggle(Localization.LocalizeCommandOptionName("SelectFaces", 367), ref longerThanEdgeLength);

        // Lower bound 0, no upper bound.
        var edgeLength = new OptionDouble(m_edge_length, 0.0, RhinoMath.UnsetValue);
        gm.AddOptionDouble(Localization.LocalizeCommandOptionName("EdgeLength", 368), ref edgeLength);
        int selectEdgeIndex = gm.AddOption(Localization.LocalizeCommandOptionName("SelectEdge", 369));
        // -1 never matches a real option index, so branches for options that were not added cannot
        // fire.
        int borderOnlyIndex = -1, makeCopyIndex = -1;
        var borderOnly = new OptionToggle(border, Localization.LocalizeCommandOptionValue("No", 662), Localization.LocalizeCommandOptionValue("Yes", 663));
        var makeCopy = new OptionToggle(copy, Localization.LocalizeCommandOptionValue("No", 664), Localization.LocalizeCommandOptionValue("Yes", 665));
        if (!select)
        {
          borderOnlyIndex = gm.AddOptionToggle(Localization.LocalizeCommandOptionName("BorderOnly", 370), ref borderOnly);
          if (!border)
            makeCopyIndex = gm.AddOptionToggle(Localization.LocalizeCommandOptionName("MakeCopy", 371), ref makeCopy);
        }

        var drc = gm.Get();
        // An option or a number keeps the loop going (Nothing); Enter ends it with Success and any
        // other result, such as a cancel, with that result, through the while condition.
        rc = drc == GetResult.Option || drc == GetResult.Number ? Result.Nothing : drc == GetResult.Nothing ? Result.Success : gm.CommandResult();
        if (Result.Nothing != rc)
          continue;

        if (drc == GetResult.Option)
        {
          if (selectEdgeIndex == gm.Option().Index)
          {
            double length;
            // On a successful pick, the length goes into the option object and reaches EdgeLength
            // below; a failed pick leaves the current length unchanged.
            if (GetEdgeLength(out length))
            {
              edgeLength.CurrentValue = length;
            }
          }
          else if (borderOnlyIndex == gm.Option().Index)
          {
            // BorderOnly overrides copying; the Mode assignment triggers UpdateView, and the next
            // pass hides MakeCopy.
            border = borderOnly.CurrentValue;
            copy = false;
            Mode = border ? CommandMode.Border : CommandMode.Extract;
          }
          else if (makeCopyIndex == gm.Option().Index)
          {
            copy = makeCopy.CurrentValue;
            Mode = copy ? CommandMode.CopyFaces : CommandMode.Extract;
          }
          // Both values are written back after any option, so whichever one actually changed
          // raises PropertyChanged and refreshes the highlight.
          GreaterThan = longerThanEdgeLength.CurrentValue ? 1 : 0;
          EdgeLength = edgeLength.CurrentValue;
        }
        else if (drc == GetResult.Number)
        {
          // A bare number typed at the prompt sets the threshold directly.
          EdgeLength = gm.Number();
        }
        else if( drc == GetResult.Cancel || drc == GetResult.Nothing )
        {
          break;
        }
      }
      m_hilights.Enabled = false;
      m_doc.Views.Redraw();
      return rc;
    }
  }

  /// <summary>
  /// Eto panel for the dialog; every edit goes through the DataContext view model rather than
  /// holding its own state.
  /// </summary>
  class ExtractMeshFacesByEdgeLengthDlg : Panel
  {
    readonly NumericUpDownWithUnitParsing m_edge_length_edit;
    readonly CheckBox m_border_only_check;
    readonly CheckBox m_make_copy_box;
    public ExtractMeshFacesByEdgeLengthDlg(CommandMode mode, double startingIncrement)
    {
      // Sets the spin step of the length editor, starting from the order of magnitude of the
      // starting length and following later changes.
      var increment_edit = new NumericUpDownByOrderOfMagnitude();
      increment_edit.SetBaseValue(startingIncrement);
      var increment_label = new Label { Text = Localization.LocalizeString("Increment", 283), VerticalAlignment = VerticalAlignment.Center };
      m_edge_length_edit = new NumericUpDownWithUnitParsing(true);
      m_edge_length_edit.BindDataContext(c => c.Value, (ExtractMeshFacesByEdgeLengthViewModel m) => m.EdgeLength);
      m_edge_length_edit.DecimalPlaces = 6;
      m_edge_length_edit.MinValue = 0.0;
      m_edge_length_edit.Increment = increment_edit.Value;
      increment_edit.ValueChanged += delegate
      {
        m_edge_length_edit.Increment = increment_edit.Value;
      };

      var edge_length_label = new Label {Text = Localization.LocalizeString("Edge length", 465), VerticalAlignment = VerticalAlignment.Center};

      var select_edge_button = new Button { Text = Localization.LocalizeString("Select edge", 288) };
      select_edge_button.Click += delegate
      {
        // The edge pick runs through PushPickButton rather than directly from the click handler.
        this.PushPickButton(delegate(object sender, EventArgs e2) {  SelectEdge(); });
      };

      var choiceControl = new RadioButtonList();
      choiceControl.Items.Add(Localization.LocalizeString("Shorter than edge length", 286));
      choiceControl.Items.Add(Localization.LocalizeString("Longer than edge length", 287));
      var spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small);
      choiceControl.Orientation = Orientation.Vertical;
      choiceControl.Spacing = spacing;
      // Item order matters: index 0 is "Shorter" and index 1 is "Longer", matching GreaterThan's
      // 0/1.
      choiceControl.SelectedIndexBinding.BindDataContext((ExtractMeshFacesByEdgeLengthViewModel m ) => m.GreaterThan);

      var layout = new TableLayout { Spacing = spacing };
      layout.Rows.Add(new TableRow(edge_length_label, new TableCell(m_edge_length_edit, true), select_edge_button));
      layout.Rows.Add(new TableRow(increment_label, increment_edit, new TableCell()));

      TableLayout cb_layout = null;
      // Both boxes are always created so that ModeChanged can read them, but they are laid out
      // only in Extract-family modes.
      m_border_only_check = new CheckBox();
      m_make_copy_box = new CheckBox();
      if (CommandMode.Extract == mode || CommandMode.Border == mode || CommandMode.CopyFaces == mode)
      {
        m_border_only_check.Text = Localization.LocalizeString("Border only", 683);
        m_border_only_check.Checked = CommandMode.Border == mode;
        m_border_only_check.CheckedChanged += delegate
        {
          ModeChanged();
        };
        m_make_copy_box.Text = Localization.LocalizeString("Extract a copy", 684);
        m_make_copy_box.Checked = CommandMode.CopyFaces == mode;
        m_make_copy_box.CheckedChanged += delegate
        {
          ModeChanged();
        };
        if (CommandMode.Border == mode)
        {
          // Keeps the initial state consistent with ModeChanged, where Border disables copying.
          m_make_copy_box.Enabled = false;
        }
        cb_layout = new TableLayout { Spacing = spacing };
        cb_layout.Rows.Add(new TableRow(
          new TableCell(m_border_only_check, false),
          null
        ));
        cb_layout.Rows.Add(new TableRow(
          new TableCell(m_make_copy_box, false),
          null
        ));
      }

      var stack = new StackLayout { Spacing = 2*spacing.Height, HorizontalContentAlignment = HorizontalAlignment.Stretch };
      stack.Items.Add(layout);
      stack.Items.Add(new StackLayout{Spacing = spacing.Height, Items={new StackLayoutItem(new Label(){Text = Localization.LocalizeString("Select edges", 472)}), choiceControl}});
      if (cb_layout != null)
        stack.Items.Add(cb_layout);
      Content = stack;
    }

    /// <summary>
    /// Border takes precedence and clears the copy box. Clearing it may raise CheckedChanged and
    /// re-enter here, but with Border still checked the result is the same.
    /// </summary>
    void ModeChanged()
    {
      var model = DataContext as ExtractMeshFacesByEdgeLengthViewModel;
      if (null == model)
        return;

      if (m_border_only_check.Checked.GetValueOrDefault())
      {
        model.Mode = CommandMode.Border;
        m_make_copy_box.Enabled = false;
        m_make_copy_box.Checked = false;
        return;
      }
      
      m_make_copy_box.Enabled = true;
      model.Mode = m_make_copy_box.Checked.GetValueOrDefault() ? CommandMode.CopyFaces : CommandMode.Extract;
    }

    public void SelectEdge()
    {
      var vm = DataContext as ExtractMeshFacesByEdgeLengthViewModel;
      if (null == vm)
        return;
      
      double length;
      if (vm.GetEdgeLength(out length))
      {
        // Setting the editor's value updates EdgeLength through the binding, which in turn
        // triggers UpdateView.
        m_edge_length_edit.Value = length;
      }
    }
  }
}
