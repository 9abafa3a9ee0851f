/*
 * Builds an Eto dialog that lists linetypes, each with a checkbox, its name and a drawn pattern,
 * so the user can pick which ones to import. Each linetype is wrapped in a LinetypeImport whose
 * Selected flag starts true and is two-way bound to the checkbox cell. While the dialog is open,
 * the grid is published through the static CommandsPlugIn.LtGrid so that checkbox cells can reach
 * it and apply one click to every selected row. It is cleared again on closing.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;

namespace Commands.UI.DocumentProperties
{
  class LineTypeImportUi : Rhino.UI.Forms.CommandDialog
  {
    private readonly GridView m_gv;
    public ObservableCollection<LinetypeImport> LineTypeCollection;

    public LineTypeImportUi(IEnumerable<Linetype> linetypes)
    {
      // Clears the shared grid reference so later checkbox handlers see null and return.
      Closing += (sender, args) =>
      {
        CommandsPlugIn.LtGrid = null;
      };

      LineTypeCollection = new ObservableCollection<LinetypeImport>();
      m_gv = new GridView { AllowMultipleSelection = true };
      var dc = new DrawableCell();
      dc.Paint += Dc_Paint;
      // Must be assigned before any LinetypeCheckClass cell is created, because that constructor
      // subscribes to this grid's events without a null check.
      CommandsPlugIn.LtGrid = m_gv;
      var image_column = new GridColumn {DataCell = CustomCell.Create<LinetypeCheckClass>(), Width = 20, Editable = true};
      m_gv.Columns.Add(image_column);
      m_gv.Columns.Add(new GridColumn
      {
        DataCell = new TextBoxCell{ Binding = Binding.Property((LinetypeImport r) => r.Linetype.Name) },
        Width = 200,
        Editable = false,
        HeaderText = Rhino.UI.Localization.LocalizeString("Name", 1778)
      });

      m_gv.Columns.Add(new GridColumn
      {
        DataCell = dc,
        Width = 200,
        Editable = false,
        HeaderText = Rhino.UI.Localization.LocalizeString("Pattern", 1779)
      });

      m_gv.Height = 400;
      foreach (var lt in linetypes)
      {
        LineTypeCollection.Add(new LinetypeImport { Linetype = lt, Selected = true });
      }
      m_gv.DataStore = LineTypeCollection;
      var layout = new StackLayout
      {
        Orientation = Orientation.Vertical,
        Spacing = 10,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        VerticalContentAlignment = VerticalAlignment.Stretch
      };
      layout.Items.Add(new Label { Text = Rhino.UI.Localization.LocalizeString("Select linetypes to import", 1780) });
      layout.Items.Add(new StackLayoutItem(m_gv, true));
      Buttons = ShowButtons.OkCancel;
      Padding = new Padding(10,10);
      Content = layout;
      Title = Rhino.UI.Localization.LocalizeString("Import Linetypes", 1781);
    }

    /// <summary>
    /// Draws the linetype pattern across the cell as horizontal strokes at a y of half the clip
    /// height, inset by ofs from the left and right.
    /// </summary>
    private void Dc_Paint(object sender, CellPaintEventArgs e)
    {
      var item = e.Item as LinetypeImport;
      if (item == null)
        return;
      var pen_color = SystemColors.ControlText;
      if (e.CellState == CellStates.Selected && m_gv.HasFocus)
        pen_color = SystemColors.HighlightText;
      var g = e.Graphics;
      var clipBounds = g.ClipBounds;

      // Scales by the logical pixel size: at sc 2 the inset ofs is 8 and the stroke width is 2.
      var sc = ParentWindow != null ? ParentWindow.LogicalPixelSize : 1;
      var ofs = System.Convert.ToInt16(4.0f * sc);
      var penWidth = System.Convert.ToInt16(sc);

      var width = System.Convert.ToInt16(clipBounds.Width - ofs);
      // Each unit of segment length becomes 6 points in pixels. For example, a length of 0.5 with
      // PixelsPerPoint 1 gives dd 3, which is a 3-pixel dash.
      double pix_per_unit = 6.0f * g.PixelsPerPoint;
      var height =(int) clipBounds.Height / 2;
      int start = System.Convert.ToInt16(clipBounds.X+ofs);
      int max_iteration;
      var segment_count = item.Linetype.SegmentCount;
      var segment_values = new List<double>();
      for (var i = 0; i < segment_count; i++)
      {
        double length;
        bool is_gap;
        item.Linetype.GetSegment(i, out length, out is_gap);
        segment_values.Add(length);
      }

      var segment_count2 = segment_values.Count();
      // A linetype whose Index is -1 is drawn as one unbroken line with no pattern.
      if (item.Linetype.Index == -1)
      {
        g.DrawLine(new Pen(pen_color, (int)sc), new PointF(start, height),new PointF(width, height));
        return;
      }
      // Repeats the whole segment pattern until start reaches width, for at most 250 passes.
      for (max_iteration = 0; max_iteration < 250; max_iteration++)
      {
        if (start >= width)
          break;
        for (var i = 0; start < width && i < segment_count2; i++) 
        {
          if (start >= width)
            break;
          double dd = pix_per_unit * segment_values[i];
          // Zero-length segments become 1 pixel. Any segment shorter than the pen width also gets
          // penWidth added, so dots stay visible.
          if (segment_values[i] == 0)
            dd = 1.0;
          var count = (int)dd;
          if ((int)dd < penWidth)
            count += penWidth;
          if (count >= width)
            count = width;
          // Only even-indexed segments are stroked; odd ones just move start forward and leave a
          // blank.
          if (i%2==0)
          {
            g.DrawLine(new Pen(pen_color, (int)sc), new PointF(start, height), new PointF(start + count, height));
          }
          start += count;
        }
      }
    }
  }
  
  /// <summary>
  /// Checkbox cell that applies one user click to all selected rows. JustClicked is set only by a
  /// grid CellClick in column 0, so CheckedChanged events caused by binding updates are ignored. It
  /// is reset on DataContextChanged and on mouse-wheel scrolling, when the cell may be rebound to
  /// another row.
  /// </summary>
  class LinetypeCheckClass : CheckBox
  {
    public LinetypeCheckClass()
    {
      this.BindDataContext(c => c.Checked, (LinetypeImport m) => m.Selected, DualBindingMode.TwoWay);
      DataContextChanged += (sender, args) => JustClicked = false;
      CommandsPlugIn.LtGrid.MouseWheel += (sender, args) => JustClicked = false;
      CheckedChanged += (sender, args) =>
      {
        if(!JustClicked)
          return;
        if (CommandsPlugIn.LtGrid == null)
          return;
        var data = CommandsPlugIn.LtGrid.DataStore as ObservableCollection<LinetypeImport>;
        if (data == null)
          return;
        // Copies the new checked state into every selected row's Selected, so one click sets a
        // whole multi-row selection.
        foreach (int row in CommandsPlugIn.LtGrid.SelectedRows)
        {
          var ch = Checked;
          if (ch.HasValue)
            data[row].Selected = ch.Value;
        }

        JustClicked = false;
      };
      CommandsPlugIn.LtGrid.CellClick += (sender, args) =>
      {
        if(args.Column==0)
          JustClicked=true;
      };
    }

    private bool JustClicked { get; set; }
  }

  /// <summary>
  /// Row view model; Selected raises change notification so checkboxes reflect values set by clicks
  /// on other rows.
  /// </summary>
  public class LinetypeImport : Rhino.UI.ViewModel
  {
    private bool m_selected;

    public bool Selected
    {
      get { return m_selected; }
      set
      {
        if (base.SetProperty(value, ref m_selected, "Selected"))
        {
          this.RaisePropertyChanged("Selected");
        }
      }
    }

    public Linetype Linetype { get; set; }
  }
}
