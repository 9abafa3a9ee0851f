/*
 * Builds a SubD sphere interactively. Stored settings are loaded into a SubDSphereOptions object,
 * the user picks a center, then gives a radius by typing a number or picking a point. Meanwhile a
 * unit sphere mesh in the chosen style is previewed, scaled and oriented around the center. The
 * same options object adds command-line options to both point prompts and reads back any change
 * after each Option result. The final mesh is transformed, converted to SubD, rescaled by
 * bounding-box diagonals and added to the document. Settings are saved when the radius prompt ends
 * with a number or point, and never on cancel.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  [CommandStyle(Style.Hidden)]
  public class SubDSphere : Command
  {
    public override string EnglishName => "TestSubDSphere";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var options = new SubDSphereOptions();
      options.GetSetting(this);

      var gp = new GetPoint();
      gp.SetCommandPrompt(Localization.LocalizeString("Center of SubD sphere", 1983));
      gp.AcceptNumber(true, false);
      for (;;)
      {
        // Options are cleared and added again on every pass because changing the style changes
        // which integer options appear.
        gp.ClearCommandOptions();
        options.AddGetOptions(gp);
        gp.AcceptPoint(false);
        var rc = gp.Get();
        if (rc == GetResult.Option)
          options.UpdateGetOptions(gp);
        else if (rc == GetResult.Point)
          break;
        else
          return Result.Cancel;
      }
      Point3d center = gp.Point();

      var gp2 = new SubDSphereOptions.GetSubDSpherePoint(center);
      gp2.SetCommandPrompt(Localization.LocalizeString("Radius of SubD sphere", 1984));
      // The default typed radius is the last radius this command instance used, starting at 1.0.
      gp2.SetDefaultNumber(m_radius);
      gp2.AcceptNumber(true, false);
      for (; ; )
      {
        gp2.ClearCommandOptions();
        options.AddGetOptions(gp2);
        // Reading options.Mesh builds a new unit sphere from the current style and counts, so the
        // preview shows the latest option values.
        gp2.Mesh = options.Mesh;
        var rc = gp2.Get();
        if (rc == GetResult.Option)
          options.UpdateGetOptions(gp2);
        else if (rc == GetResult.Number)
        {
          // A negative typed radius is made positive. Below RhinoMath.ZeroTolerance,
          // CalculateTransform returns false, so nothing is added but the loop still ends.
          double radius = Math.Abs(gp2.Number());
          Transform xform = new Transform(1);
          if (gp2.CalculateTransform(gp2.View().ActiveViewport, radius, ref xform))
          {
            var mesh = gp2.Mesh;
            if (mesh != null)
            {
              // The preview mesh is transformed in place from unit size to the final size and
              // position.
              mesh.Transform(xform);
              m_radius = radius;

              AddMeshToDocAsSubDScaled(doc, gp.Point(), mesh);
            }
          }
          break;
        }
        else if (rc == GetResult.Point)
        {
          Point3d pt = gp2.Point();
          Transform xform = new Transform(1);
          if (gp2.CalculateTransform(gp2.View().ActiveViewport, pt, ref xform))
          {
            var mesh = gp2.Mesh;
            if (mesh != null)
            {
              mesh.Transform(xform);
              // For a picked point the stored radius is its distance from the center. For example,
              // center (0,0,0) and point (3,4,0) give 5.
              m_radius = center.DistanceTo(pt);

              AddMeshToDocAsSubDScaled(doc, gp.Point(), mesh);
            }
          }
          break;
        }
        else
          return Result.Cancel;
      }
      options.SetSetting(this);
      doc.Views.Redraw();
      return Result.Success;
    }

    /// <summary>
    /// The SubD made from the mesh need not match the mesh's size, so it is scaled about the center
    /// until its bounding-box diagonal equals the mesh's. It is then added to the document, and the
    /// local SubD is disposed when the using block ends.
    /// </summary>
    static private void AddMeshToDocAsSubDScaled(RhinoDoc doc, Point3d centerPoint3d, Mesh mesh)
    {
      using (SubD subD = SubD.CreateFromMesh(mesh))
      {
        var bbMesh = mesh.GetBoundingBox(true);
        var bbSubD = subD.GetBoundingBox(true);
        var xform = ScaleFromBoundingBoxDiagonals(centerPoint3d, bbMesh, bbSubD);
        subD.Transform(xform);
        doc.Objects.AddSubD(subD);
      }
    }

    /// <summary>
    /// The scale is the ratio of the two box diagonals. A mesh diagonal of 10 and a SubD diagonal
    /// of 8 give a scale of 1.25 about scalePoint3D.
    /// </summary>
    static private Transform ScaleFromBoundingBoxDiagonals(Point3d scalePoint3D, BoundingBox bb, BoundingBox bb2)
    {
      var d1 = bb.Corner(true, true, true).DistanceTo(bb.Corner(false, false, false));
      var d2 = bb2.Corner(true, true, true).DistanceTo(bb2.Corner(false, false, false));
      var scale = d1 / d2;
      return Transform.Scale(scalePoint3D, scale);
    }

    /// <summary>
    /// The last used radius is kept on the command instance only and is not written to Settings.
    /// </summary>
    double m_radius = 1.0;
  }

  #region sub classes
  /// <summary>
  /// Holds the sphere style and per-style face or subdivision counts, plus the OptionInteger boxes
  /// and option indexes that tie them to a GetPoint prompt.
  /// </summary>
  class SubDSphereOptions
  {
    enum SubDSphereStyle
    {
      Uv,
      Triangles,
      Quads
    }
    /// <summary>
    /// SetDefaults does not touch the style, so it keeps the enum default, Uv, until GetSetting
    /// reads it.
    /// </summary>
    SubDSphereStyle m_style;
    internal int m_vertical_faces;
    internal int m_around_faces;
    internal int m_tri_subdivisions;
    internal int m_quad_subdivisions;

    public SubDSphereOptions()
    {
      SetDefaults();
    }

    internal void SetDefaults()
    {
      m_vertical_faces = 10;
      m_around_faces = 10;
      m_tri_subdivisions = 1;
      m_quad_subdivisions = 1;
    }

    /// <summary>
    /// Vertical faces are read as at least 2 and around faces as at least 3. Triangle subdivisions
    /// are clamped to 1..7 and quad subdivisions to 1..8, with Quads as the default style.
    /// </summary>
    internal void GetSetting(Command command)
    {
      m_style = command.Settings.GetEnumValue("Style", SubDSphereStyle.Quads);
      m_vertical_faces = command.Settings.GetInteger("VerticalFaces", 10, 2, true);
      m_around_faces = command.Settings.GetInteger("AroundFaces", 10, 3, true);
      m_tri_subdivisions = command.Settings.GetInteger("TriSubdivisions", 1, 1, 7);
      m_quad_subdivisions = command.Settings.GetInteger("QuadSubdivisions", 1, 1, 8);
    }

    internal void SetSetting(Command command)
    {
      command.Settings.SetEnumValue("Style", m_style);
      command.Settings.SetInteger("VerticalFaces", m_vertical_faces);
      command.Settings.SetInteger("AroundFaces", m_around_faces);
      command.Settings.SetInteger("TriSubdivisions", m_tri_subdivisions);
      command.Settings.SetInteger("QuadSubdivisions", m_quad_subdivisions);
    }

    OptionInteger m_opt_vertical_faces;
    OptionInteger m_opt_around_faces;
    OptionInteger m_opt_tri_subdivisions;
    OptionInteger m_opt_quad_subdivisions;
    /// <summary>
    /// An index of -1 marks an option that is not on the current prompt, so UpdateGetOptions cannot
    /// match it.
    /// </summary>
    int m_idx_style = -1;
    int m_idx_vertical_faces = -1;
    int m_idx_around_faces = -1;
    int m_idx_tri_subdivisions = -1;
    int m_idx_quad_subdivisions = -1;
    internal void AddGetOptions(GetPoint get)
    {
      // The option boxes are created once and then reused, so values the user edits carry over
      // between the center and radius prompts. The subdivision boxes accept 0, while values read
      // back from settings are clamped to at least 1.
      if (m_opt_vertical_faces == null)
        m_opt_vertical_faces = new OptionInteger(m_vertical_faces, true, 2);
      if (m_opt_around_faces == null)
        m_opt_around_faces = new OptionInteger(m_around_faces, true, 3);
      if (m_opt_tri_subdivisions == null)
        m_opt_tri_subdivisions = new OptionInteger(m_tri_subdivisions, 0, 7);
      if (m_opt_quad_subdivisions == null)
        m_opt_quad_subdivisions = new OptionInteger(m_quad_subdivisions, 0, 8);
      // Only the current style's integer options are added below, so indexes left from an earlier
      // prompt must be cleared.
      m_idx_vertical_faces = -1;
      m_idx_around_faces = -1;
      m_idx_tri_subdivisions = -1;
      m_idx_quad_subdivisions = -1;

      var styles = new List<LocalizeStringPair>
      {
        Localization.LocalizeCommandOptionValue("Uv", 1990),
        Localization.LocalizeCommandOptionValue("Triangles", 2160),
        Localization.LocalizeCommandOptionValue("Quads", 2176)
      };
      // The list position is cast back to SubDSphereStyle in UpdateGetOptions, so this list must
      // keep the enum order Uv, Triangles, Quads.
      m_idx_style = get.AddOptionList(Localization.LocalizeCommandOptionName("Style", 1496), styles, (int)m_style);
      switch (m_style)
      {
        case SubDSphereStyle.Uv:
          m_idx_vertical_faces = get.AddOptionInteger(Localization.LocalizeCommandOptionName("VerticalFaces", 2438), ref m_opt_vertical_faces);
          m_idx_around_faces = get.AddOptionInteger(Localization.LocalizeCommandOptionName("AroundFaces", 2439), ref m_opt_around_faces);
          break;
        case SubDSphereStyle.Triangles:
          m_idx_tri_subdivisions = get.AddOptionInteger(Localization.LocalizeCommandOptionName("Subdivisions", 2440),
            ref m_opt_tri_subdivisions);
          break;
        case SubDSphereStyle.Quads:
          m_idx_quad_subdivisions = get.AddOptionInteger(Localization.LocalizeCommandOptionName("Subdivisions", 2444),
            ref m_opt_quad_subdivisions);
          break;
      }
    }

    internal void UpdateGetOptions(GetPoint get)
    {
      if (GetResult.Option == get.Result())
      {
        // The chosen option's index identifies which field to update. A list pick is cast to the
        // style, and integer options copy the box's current value.
        if (m_idx_style == get.Option().Index)
          m_style = (SubDSphereStyle)get.Option().CurrentListOptionIndex;
        else if (m_idx_vertical_faces == get.Option().Index)
          m_vertical_faces = m_opt_vertical_faces.CurrentValue;
        else if (m_idx_around_faces == get.Option().Index)
          m_around_faces = m_opt_around_faces.CurrentValue;
        else if (m_idx_tri_subdivisions == get.Option().Index)
          m_tri_subdivisions = m_opt_tri_subdivisions.CurrentValue;
        else if (m_idx_quad_subdivisions == get.Option().Index)
          m_quad_subdivisions = m_opt_quad_subdivisions.CurrentValue;
      }
    }

    /// <summary>
    /// Point getter that previews the sphere mesh. Each mouse move recomputes the transform, and
    /// each dynamic draw shows the mesh wires in the current layer color with that transform
    /// applied.
    /// </summary>
    internal class GetSubDSpherePoint : GetPoint
    {
      Transform m_xform;
      readonly Point3d m_origin;
      bool m_draw;

      public GetSubDSpherePoint(Point3d origin)
      {
        m_origin = origin;
        m_draw = false;
        SetBasePoint(m_origin, true);
        DrawLineFromPoint(m_origin, true);
        MouseMove += OnMouseMove;
        DynamicDraw += OnDynamicDraw;
      }

      void OnMouseMove(object sender, GetPointMouseEventArgs e)
      {
        // m_draw becomes false when no valid transform exists, for example with the cursor on the
        // center, which hides the preview.
        m_draw = CalculateTransform(e.Viewport, e.Point, ref m_xform);
      }

      void OnDynamicDraw(object sender, GetPointDrawEventArgs e)
      {
        if (m_draw && null != Mesh)
        {
          // The display's model transform is saved and restored so that drawing after this mesh is
          // not moved.
          var model_xform = e.Display.ModelTransform;
          e.Display.ModelTransform = m_xform;
          Color color = e.RhinoDoc.Layers.CurrentLayer.Color;
          e.Display.DrawMeshWires(Mesh, color);
          e.Display.ModelTransform = model_xform;
        }
      }

      /// <summary>
      /// Maps the unit sphere onto a plane at the center whose X axis points at pt, with the
      /// construction plane deciding the roll, and scales it by the distance. For example, with
      /// center at the origin, a world construction plane and pt (2,0,0), v is (2,0,0) and v1 is
      /// Z×X = Y. The plane is then world XY, and the result is a uniform scale of 2 about the
      /// origin.
      /// </summary>
      public bool CalculateTransform(RhinoViewport vp, Point3d pt, ref Transform xform)
      {
        bool rc = false;
        if (null == vp)
          return false;
        xform = Transform.Identity;
        if (pt.IsValid)
        {
          Plane plane = new Plane(vp.ConstructionPlane());
          plane.Origin = m_origin;
          Vector3d v = pt - plane.Origin;
          double length = v.Length;
          if (length >= RhinoMath.ZeroTolerance)
          {
            // When v is parallel or antiparallel to the plane normal the cross product would be
            // zero, so the plane's Y axis is used as the second direction instead.
            Vector3d v1 = v.IsParallelTo(plane.Normal) != 0 ? plane.YAxis : Vector3d.CrossProduct(plane.Normal, v);
            plane = new Plane(plane.Origin, v, v1);
            if (plane.IsValid)
            {
              Transform xf0 = Transform.PlaneToPlane(Plane.WorldXY, plane);
              Transform xf1 = Transform.Scale(plane, length, length, length);
              // xf0 is applied first, placing the sphere on the plane, and xf1 then scales it
              // about the plane origin.
              xform = xf1 * xf0;
              rc = xform.IsValid;
            }
          }
        }
        return rc;
      }

      /// <summary>
      /// A typed radius gives no direction, so the sphere keeps the construction plane's
      /// orientation and is only moved to the center and scaled.
      /// </summary>
      public bool CalculateTransform(RhinoViewport vp, double radius, ref Transform xform)
      {
        bool rc = false;
        if (null == vp)
          return false;
        xform = Transform.Identity;
        if (radius >= RhinoMath.ZeroTolerance)
        {
          Plane plane = new Plane(vp.ConstructionPlane());
          plane.Origin = m_origin;
          var xf0 = Transform.PlaneToPlane(Plane.WorldXY, plane);
          var xf1 = Transform.Scale(plane, radius, radius, radius);
          xform = xf1 * xf0;
          rc = xform.IsValid;
        }
        return rc;
      }

      public Mesh Mesh { get; set; }
    }

    /// <summary>
    /// Each read builds a new radius-1 sphere mesh at the world origin in the current style. Any
    /// style outside the three enum members throws.
    /// </summary>
    internal Mesh Mesh
    {
      get
      {
        Plane plane = Plane.WorldXY;
        Sphere sphere = new Sphere(plane, 1);
        switch (m_style)
        {
          case SubDSphereStyle.Uv:
            return Mesh.CreateFromSphere(sphere, m_vertical_faces, m_around_faces);
          case SubDSphereStyle.Triangles:
            return Mesh.CreateIcoSphere(sphere, m_tri_subdivisions);
          case SubDSphereStyle.Quads:
            return Mesh.CreateQuadSphere(sphere, m_quad_subdivisions);
          default:
            throw new ArgumentOutOfRangeException();
        }
      }
    }
  }
  #endregion
}
