/*
 * Draws edge decorations for every brep arriving at the component's first input: an index label, a
 * tick along the averaged face normal at each edge midpoint and, optionally, a direction arrow. A
 * single size choice drives the whole feature. The context menu changes it with undo support, the
 * document file stores it, and the preview reads it both to switch drawing off and to set text and
 * arrowhead size.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using GH_IO.Serialization;
using Rhino.Geometry;
using Rhino;

namespace FilletEdgeComponents
{
  /// <summary>
  /// Base component that draws brep edge labels/arrows in the viewport.
  /// </summary>
  public abstract class BrepDecorationComponent : GH_Component
  {
    #region Size helpers
    /// <summary>
    /// Parallel to _sizeValues by index; "Off" at index 0 pairs with size 0, which the preview
    /// treats as disabled.
    /// </summary>
    string[] _sizeNames = 
    {
      "Off", "Small", "Medium", "Large"
    };

    /// <summary>
    /// Each value serves as both the label text height and the arrowhead size.
    /// </summary>
    int[] _sizeValues = 
    {
      0,     14,     18,      22
    };
    #endregion

    /// <summary>
    /// Starts at 2 (Medium, 18) for a new component, but Read falls back to 1 when a file holds no
    /// stored value.
    /// </summary>
    int _chosenIndex = 2;

    #region Constructor
    public BrepDecorationComponent(string name, string nickname, string description, string category, string subCategory)
      : base(name, nickname, description, category, subCategory)
    {
      // Derived components may set this to false to draw labels and ticks without arrows.
      DrawEdgeDirection = true;
    }
    #endregion

    #region Properties
    protected bool DrawEdgeDirection { get; set; }
    #endregion

    #region Vis
    void DrawBrepEdgeDecoration(Brep b, IGH_PreviewArgs args)
    {
      // Guards an out-of-range index by falling back to the Medium size.
      int textSize = _sizeValues[2];
      if (_chosenIndex >= 0 && _chosenIndex < _sizeValues.Length) 
        textSize = _sizeValues[_chosenIndex];

      // Selected components draw in the viewport's wire colour, others in black.
      Color clr = Attributes.Selected ? args.WireColour : Color.Black;
      
      for (int i = 0; i < b.Edges.Count; i++)
      {
        var be = b.Edges[i];
        double param;
        if (!be.NormalizedLengthParameter(0.5, out param))
          continue;

        var bep = b.Edges[i].PointAt(param);
        var edgeLength = be.GetLength(0.001);
        // Summing the normals of the adjacent faces makes the tick point between them on an
        // interior edge; the sum is then unitized.
        var v = Vector3d.Zero;
        foreach (var f in be.AdjacentFaces())
        {
          var bs = b.Faces[f];
          double u, V;
          bs.ClosestPoint(bep, out u, out V);
          v += bs.NormalAt(u, V);
        }

        v.Unitize();
        // Tick length is a quarter of the edge length and the label sits just past it; a 10-unit
        // edge gets a 2.5-unit tick and a label at 3 units.
        var line = new Line(bep, bep + edgeLength * 0.25 * v);
        args.Display.DrawLine(line, clr);
        args.Display.Draw2dText(string.Format("{0}", i), clr, bep + edgeLength * 0.3 * v, true, textSize);

        if (DrawEdgeDirection)
        {
          double t;
          // The arrow runs from the midpoint to the point at 60% of the length, so it shows the
          // edge's direction and spans a tenth of the edge.
          be.NormalizedLengthParameter(0.6, out t);
          var line2 = new Line(bep, be.PointAt(t));
          args.Display.DrawArrow(line2, clr, textSize, 0.0);
        }
      }
    }

    public override void DrawViewportMeshes(IGH_PreviewArgs args)
    {
      base.DrawViewportMeshes(args);
      // Index 0 is "Off", so nothing is drawn.
      if (_chosenIndex == 0) return;

      if (Params.Input.Count > 0)
      {
        var brepParam = Params.Input[0];
        if (brepParam == null) return;

        // Disabling depth testing keeps decorations visible through geometry; the matching pop
        // restores the previous state.
        args.Display.PushDepthTesting(false);
        foreach (var goo in brepParam.VolatileData.AllData(true))
        {
          Brep b;
          if (goo.CastTo(out b))
            DrawBrepEdgeDecoration(b, args);
        }
        args.Display.PopDepthTesting();
      }
    }
    #endregion

    #region Context menu
    protected override void AppendAdditionalComponentMenuItems(ToolStripDropDown menu)
    {
      var subMenu = Menu_AppendItem(menu, "Edge decoration:");
      for (int i = 0; i < _sizeNames.Length; i++)
      {
        var name = _sizeNames[i];
        // The Tag carries the size index that MenuSizeClicked reads back; the current choice
        // appears checked.
        Menu_AppendItem(subMenu.DropDown, name, MenuSizeClicked, true, name == _sizeNames[_chosenIndex]).Tag = i;
      }
    }

    private void MenuSizeClicked(object sender, EventArgs e)
    {
      var item = sender as ToolStripMenuItem;
      if (item != null)
      {
        var index = (int)item.Tag;
        // Re-choosing the current size records no undo and triggers no redraw.
        if (index == _chosenIndex) return;

        // The undo event is recorded before the change so that undoing restores the prior index.
        RecordUndoEvent("Tag Size: " + item.Text);
        _chosenIndex = index;
        Instances.RedrawAll();
      }
    }
    #endregion

    #region Serialization
    public override bool Write(GH_IWriter writer)
    {
      writer.SetInt32("ChosenIndex", _chosenIndex);
      return base.Write(writer);
    }

    public override bool Read(GH_IReader reader)
    {
      // A missing key leaves 1 (Small); the clamp keeps stored values within 0–3 so later array
      // lookups stay in range.
      _chosenIndex = 1;
      reader.TryGetInt32("ChosenIndex", ref _chosenIndex);
      _chosenIndex = RhinoMath.Clamp(_chosenIndex, 0, _sizeNames.Length - 1);

      return base.Read(reader);
    }
    #endregion
  }
}
