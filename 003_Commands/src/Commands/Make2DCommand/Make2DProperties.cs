/*
 * Holds the Make2D options as a view model: each setter stores its value and raises
 * PropertyChanged, so a bound Make2DPanel stays in step. FromSettings sets ViewNames first and
 * then reads every option under fixed keys. It writes the backing fields directly, so loading
 * raises no notifications. The forty registration rectangle corners are read and written by
 * reflection through names built from RectNames and Corners. SaveToSettings writes the same keys,
 * so a save followed by a load restores the same values.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands.Make2DCommand
{
  /// <summary>
  /// The Make2D options: layout, output properties, which curves to make, the output layer, the
  /// view to draw and the near rectangles kept for registering drawings of the same view direction
  /// with earlier ones. Read from and saved to the command's settings.
  /// </summary>
  class Make2DProperties : ViewModel
  {
    LayoutStyle m_layout_style = LayoutStyle.View;
    OutputProperties m_output_properties = OutputProperties.ByOutputLayers;
    /// <summary>
    /// Of these flags only m_create_clipping_plane_intersections starts true; the rest start false.
    /// </summary>
    bool m_create_hidden, m_show_tangents, m_show_view_rectangle, m_create_scene_silhouette, m_create_clipping_plane_intersections = true, m_create_group, m_register_with_previous;
    string m_layer_name = "Make2D";
    /// <summary>
    /// The ViewIndex setter clamps this to 0 through ViewNames.Length - 1. For example, with 3
    /// views, setting 5 stores 2 and setting -1 stores 0; with no views it is always 0.
    /// </summary>
    int m_view_index;

    /// <summary>The names of the views the drawing can be made from; the first is the active view.</summary>
    public string[] ViewNames { get; private set; } = new string[0];

    /// <summary>
    /// Every setter raises PropertyChanged, even when the new value equals the old one.
    /// </summary>
    public LayoutStyle LayoutStyle { get => m_layout_style; set { m_layout_style = value; RaisePropertyChanged(); } }
    public OutputProperties OutputProperties { get => m_output_properties; set { m_output_properties = value; RaisePropertyChanged(); } }
    public bool CreateHidden { get => m_create_hidden; set { m_create_hidden = value; RaisePropertyChanged(); } }
    public bool ShowTangents { get => m_show_tangents; set { m_show_tangents = value; RaisePropertyChanged(); } }
    public bool ShowViewRectangle { get => m_show_view_rectangle; set { m_show_view_rectangle = value; RaisePropertyChanged(); } }
    public bool CreateSceneSilhouette { get => m_create_scene_silhouette; set { m_create_scene_silhouette = value; RaisePropertyChanged(); } }
    public bool CreateClippingPlaneIntersections { get => m_create_clipping_plane_intersections; set { m_create_clipping_plane_intersections = value; RaisePropertyChanged(); } }
    public bool CreateGroup { get => m_create_group; set { m_create_group = value; RaisePropertyChanged(); } }
    public bool RegisterWithPrevious { get => m_register_with_previous; set { m_register_with_previous = value; RaisePropertyChanged(); } }
    /// <summary>
    /// Null becomes an empty string. Make2DLayerTable treats a blank name as "Make2D".
    /// </summary>
    public string LayerName { get => m_layer_name; set { m_layer_name = value ?? string.Empty; RaisePropertyChanged(); } }
    /// <summary>The index of the drawn view in ViewNames (0 is the active view).</summary>
    public int ViewIndex { get => m_view_index; set { m_view_index = Math.Max(0, Math.Min(value, Math.Max(0, ViewNames.Length - 1))); RaisePropertyChanged(); } }
    /// <summary>Which of the two perspective rectangles the next new perspective view replaces.</summary>
    public int PersIndex { get; set; }

    // The near rectangles of earlier drawings, by view direction (corners 00, 10, 11, 01).
    public Point3d TopRect00 { get; set; } = Point3d.Origin; public Point3d TopRect10 { get; set; } = Point3d.Origin; public Point3d TopRect11 { get; set; } = Point3d.Origin; public Point3d TopRect01 { get; set; } = Point3d.Origin;
    public Point3d FrontRect00 { get; set; } = Point3d.Origin; public Point3d FrontRect10 { get; set; } = Point3d.Origin; public Point3d FrontRect11 { get; set; } = Point3d.Origin; public Point3d FrontRect01 { get; set; } = Point3d.Origin;
    public Point3d SideRect00 { get; set; } = Point3d.Origin; public Point3d SideRect10 { get; set; } = Point3d.Origin; public Point3d SideRect11 { get; set; } = Point3d.Origin; public Point3d SideRect01 { get; set; } = Point3d.Origin;
    public Point3d NE00 { get; set; } = Point3d.Origin; public Point3d NE10 { get; set; } = Point3d.Origin; public Point3d NE11 { get; set; } = Point3d.Origin; public Point3d NE01 { get; set; } = Point3d.Origin;
    public Point3d NW00 { get; set; } = Point3d.Origin; public Point3d NW10 { get; set; } = Point3d.Origin; public Point3d NW11 { get; set; } = Point3d.Origin; public Point3d NW01 { get; set; } = Point3d.Origin;
    public Point3d SE00 { get; set; } = Point3d.Origin; public Point3d SE10 { get; set; } = Point3d.Origin; public Point3d SE11 { get; set; } = Point3d.Origin; public Point3d SE01 { get; set; } = Point3d.Origin;
    public Point3d SW00 { get; set; } = Point3d.Origin; public Point3d SW10 { get; set; } = Point3d.Origin; public Point3d SW11 { get; set; } = Point3d.Origin; public Point3d SW01 { get; set; } = Point3d.Origin;
    public Point3d OddRect00 { get; set; } = Point3d.Origin; public Point3d OddRect10 { get; set; } = Point3d.Origin; public Point3d OddRect11 { get; set; } = Point3d.Origin; public Point3d OddRect01 { get; set; } = Point3d.Origin;
    public Point3d PersRect00 { get; set; } = Point3d.Origin; public Point3d PersRect10 { get; set; } = Point3d.Origin; public Point3d PersRect11 { get; set; } = Point3d.Origin; public Point3d PersRect01 { get; set; } = Point3d.Origin;
    public Point3d Pers2Rect00 { get; set; } = Point3d.Origin; public Point3d Pers2Rect10 { get; set; } = Point3d.Origin; public Point3d Pers2Rect11 { get; set; } = Point3d.Origin; public Point3d Pers2Rect01 { get; set; } = Point3d.Origin;

    /// <summary>
    /// Each of these names joined with a corner must match a property name exactly, for example
    /// "TopRect" and "00" give TopRect00. NE, NW, SE and SW have no "Rect" suffix because their
    /// properties have none. The ten names and four corners give forty properties.
    /// </summary>
    static readonly string[] RectNames = { "TopRect", "FrontRect", "SideRect", "NE", "NW", "SE", "SW", "OddRect", "PersRect", "Pers2Rect" };
    static readonly string[] Corners = { "00", "10", "11", "01" };

    /// <summary>The options saved by the last run (defaults where none are), for the views given.</summary>
    public static Make2DProperties FromSettings(PersistentSettings settings, RhinoView[] views)
    {
      // A null view array gives no names. A null view or viewport gives an empty name, which keeps
      // the positions of the other views.
      var p = new Make2DProperties { ViewNames = (views ?? new RhinoView[0]).Select(v => v?.ActiveViewport?.Name ?? string.Empty).ToArray() };
      // With no settings the constructor defaults are returned as they are.
      if (settings == null) return p;
      // Each read passes the field's current default, so a key that is missing keeps that default.
      p.m_layout_style = settings.GetEnumValue("LayoutStyle", p.m_layout_style);
      p.m_output_properties = settings.GetEnumValue("OutputProperties", p.m_output_properties);
      p.m_create_hidden = settings.GetBool("CreateHidden", p.m_create_hidden);
      p.m_show_tangents = settings.GetBool("ShowTangents", p.m_show_tangents);
      p.m_show_view_rectangle = settings.GetBool("ShowViewRectangle", p.m_show_view_rectangle);
      p.m_create_scene_silhouette = settings.GetBool("CreateSceneSilhouette", p.m_create_scene_silhouette);
      p.m_create_clipping_plane_intersections = settings.GetBool("CreateClippingPlaneIntersections", p.m_create_clipping_plane_intersections);
      p.m_create_group = settings.GetBool("CreateGroup", p.m_create_group);
      p.m_register_with_previous = settings.GetBool("RegisterWithPrevious", p.m_register_with_previous);
      // Assigning the field directly skips the LayerName setter's null-to-empty rule.
      p.m_layer_name = settings.GetString("LayerName", p.m_layer_name);
      // PersIndex has no field initializer, so 0 is passed as its default explicitly.
      p.PersIndex = settings.GetInteger("PersIndex", 0);
      foreach (var name in RectNames)
        foreach (var corner in Corners)
        {
          // The property's current value, the origin, serves as the default when no corner has
          // been saved yet.
          var property = typeof(Make2DProperties).GetProperty(name + corner);
          property.SetValue(p, settings.GetPoint3d(name + corner, (Point3d)property.GetValue(p)));
        }
      return p;
    }

    /// <summary>Keeps the options (and the registration rectangles) for the next run.</summary>
    public void SaveToSettings(PersistentSettings settings)
    {
      if (settings == null) return;
      settings.SetEnumValue("LayoutStyle", m_layout_style);
      settings.SetEnumValue("OutputProperties", m_output_properties);
      settings.SetBool("CreateHidden", m_create_hidden);
      settings.SetBool("ShowTangents", m_show_tangents);
      settings.SetBool("ShowViewRectangle", m_show_view_rectangle);
      settings.SetBool("CreateSceneSilhouette", m_create_scene_silhouette);
      settings.SetBool("CreateClippingPlaneIntersections", m_create_clipping_plane_intersections);
      settings.SetBool("CreateGroup", m_create_group);
      settings.SetBool("RegisterWithPrevious", m_register_with_previous);
      settings.SetString("LayerName", m_layer_name);
      settings.SetInteger("PersIndex", PersIndex);
      // The same forty keys as in FromSettings, so the rectangles saved here are the ones read
      // back on the next run.
      foreach (var name in RectNames)
        foreach (var corner in Corners)
          settings.SetPoint3d(name + corner, (Point3d)typeof(Make2DProperties).GetProperty(name + corner).GetValue(this));
    }
  }
}
