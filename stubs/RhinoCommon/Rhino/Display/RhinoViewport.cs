// Stand-in for the host's viewport: construction plane and camera; nothing is drawn.
using System;
using Rhino.Geometry;

namespace Rhino.Display
{
  public class RhinoViewport : IDisposable
  {
    /// <summary>A viewport holds nothing to release.</summary>
    public void Dispose() { }
    Plane m_cplane = Plane.WorldXY;
    internal RhinoViewport(RhinoView parent, string name)
    {
      ParentView = parent; Name = name; Id = Guid.NewGuid();
      switch (name)
      {
        case "Front": m_cplane = Plane.WorldZX; m_cplane = new Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.ZAxis); CameraDirection = Vector3d.YAxis; IsParallelProjection = true; break;
        case "Right": m_cplane = new Plane(Point3d.Origin, Vector3d.YAxis, Vector3d.ZAxis); CameraDirection = -Vector3d.XAxis; IsParallelProjection = true; break;
        case "Top": CameraDirection = -Vector3d.ZAxis; IsParallelProjection = true; break;
        default: CameraDirection = new Vector3d(-1, 1, -1); IsParallelProjection = false; break;
      }
      CameraUp = Vector3d.ZAxis;
      CameraLocation = Point3d.Origin - CameraDirection * 50;
      Size = new System.Drawing.Size(800, 600);
    }
    /// <summary>A viewport of no view, looking down on the world XY plane.</summary>
    public RhinoViewport() : this(null, "Top") { }
    public bool SetToPlanView(Point3d planeOrigin, Vector3d planeXaxis, Vector3d planeYaxis, bool setConstructionPlane)
    {
      var normal = Vector3d.CrossProduct(planeXaxis, planeYaxis);
      if (!normal.Unitize()) return false;
      IsParallelProjection = true;
      CameraDirection = -normal;
      CameraUp = planeYaxis;
      CameraLocation = planeOrigin + normal * 50;
      if (setConstructionPlane) m_cplane = new Plane(planeOrigin, planeXaxis, planeYaxis);
      return true;
    }
    public RhinoView ParentView { get; }
    public Guid Id { get; }
    public string Name { get; set; }
    public bool IsParallelProjection { get; set; }
    public bool IsPerspectiveProjection => !IsParallelProjection;
    /// <summary>True when the camera has a location and a direction.</summary>
    public bool IsValidCamera => CameraLocation.IsValid && CameraDirection.IsValid && !CameraDirection.IsZero;
    /// <summary>True when the view frustum has a size.</summary>
    public bool IsValidFrustum => Size.Width > 0 && Size.Height > 0;
    /// <summary>
    /// IsPlanView is simply the parallel-projection flag in this stub; in RhinoCommon a plan view
    /// also needs the camera to look straight at the construction plane.
    /// </summary>
    public bool IsPlanView => IsParallelProjection;
    public Point3d CameraLocation { get; set; }
    public Vector3d CameraDirection { get; set; }
    public Vector3d CameraUp { get; set; }
    public Point3d CameraTarget { get { return CameraLocation + CameraDirection; } }
    public System.Drawing.Size Size { get; set; }
    public System.Drawing.Rectangle Bounds => new System.Drawing.Rectangle(0, 0, Size.Width, Size.Height);
    public bool ConstructionGridVisible { get; set; } = true;
    public bool ConstructionAxesVisible { get; set; } = true;
    /// <summary>Sets the pixel rectangle the viewport draws into (its size).</summary>
    public bool SetScreenPort(int left, int right, int bottom, int top)
    {
      if (right <= left || bottom == top) return false;
      Size = new System.Drawing.Size(right - left, Math.Abs(bottom - top));
      return true;
    }
    /// <summary>Turns the camera around its target: a degree a pixel, across about the world Z axis, up and down about the camera's right.</summary>
    public bool MouseRotateAroundTarget(System.Drawing.Point mousePreviousPoint, System.Drawing.Point mouseCurrentPoint)
    {
      var target = CameraTarget;
      var right = Vector3d.CrossProduct(CameraDirection, CameraUp);
      if (!right.Unitize()) return false;
      var xform = Transform.Rotation(-(mouseCurrentPoint.Y - mousePreviousPoint.Y) * Math.PI / 180, right, target)
                * Transform.Rotation(-(mouseCurrentPoint.X - mousePreviousPoint.X) * Math.PI / 180, Vector3d.ZAxis, target);
      var location = CameraLocation; location.Transform(xform);
      var direction = CameraDirection; direction.Transform(xform);
      var up = CameraUp; up.Transform(xform);
      CameraLocation = location; CameraDirection = direction; CameraUp = up;
      return true;
    }
    /// <summary>Moves the camera toward its target when dragged up, away when dragged down: 1% of the distance a pixel.</summary>
    public bool MouseDollyZoom(System.Drawing.Point mousePreviousPoint, System.Drawing.Point mouseCurrentPoint)
    {
      var target = CameraTarget;
      CameraDirection = CameraDirection * Math.Pow(1.01, mouseCurrentPoint.Y - mousePreviousPoint.Y);
      CameraLocation = target - CameraDirection;
      return true;
    }
    /// <summary>Moves the camera and its target sideways with the mouse: a pixel is the target distance over the port height.</summary>
    public bool MouseLateralDolly(System.Drawing.Point mousePreviousPoint, System.Drawing.Point mouseCurrentPoint)
    {
      var right = Vector3d.CrossProduct(CameraDirection, CameraUp);
      var up = CameraUp;
      if (!right.Unitize() || !up.Unitize()) return false;
      double step = CameraDirection.Length / Math.Max(1, Size.Height);
      CameraLocation = CameraLocation - right * ((mouseCurrentPoint.X - mousePreviousPoint.X) * step) + up * ((mouseCurrentPoint.Y - mousePreviousPoint.Y) * step);
      return true;
    }
    /// <summary>Lengthens the lens when dragged up, shortens it when dragged down: 1% a pixel.</summary>
    public bool MouseAdjustLensLength(System.Drawing.Point mousePreviousPoint, System.Drawing.Point mouseCurrentPoint)
    {
      Camera35mmLensLength = Camera35mmLensLength * Math.Pow(1.01, mousePreviousPoint.Y - mouseCurrentPoint.Y);
      return true;
    }
    public Plane ConstructionPlane() { return m_cplane; }
    public DocObjects.ConstructionPlane GetConstructionPlane() { return new DocObjects.ConstructionPlane { Plane = m_cplane }; }
    /// <summary>
    /// This stub only replaces the construction plane, with no stack to pop back to; RhinoCommon
    /// pushes the current plane onto the viewport's construction plane stack first.
    /// </summary>
    public void PushConstructionPlane(DocObjects.ConstructionPlane cplane) { if (cplane != null) m_cplane = cplane.Plane; }
    public void SetConstructionPlane(Plane plane) { m_cplane = plane; }
    public void SetConstructionPlane(DocObjects.ConstructionPlane cplane) { if (cplane != null) m_cplane = cplane.Plane; }
    /// <summary>
    /// This stub leaves the camera where it is and reports success; RhinoCommon moves the camera so
    /// that the visible objects fill the view.
    /// </summary>
    public bool ZoomExtents() { return true; }
    /// <summary>Turns the camera to one of the standard projections (the view's name is taken as given).</summary>
    public bool SetProjection(DefinedViewportProjection projection, string viewName, bool updateConstructionPlane)
    {
      Vector3d direction, up = Vector3d.ZAxis;
      switch (projection)
      {
        case DefinedViewportProjection.Top: direction = -Vector3d.ZAxis; up = Vector3d.YAxis; break;
        case DefinedViewportProjection.Bottom: direction = Vector3d.ZAxis; up = Vector3d.YAxis; break;
        case DefinedViewportProjection.Left: direction = Vector3d.XAxis; break;
        case DefinedViewportProjection.Right: direction = -Vector3d.XAxis; break;
        case DefinedViewportProjection.Front: direction = Vector3d.YAxis; break;
        case DefinedViewportProjection.Back: direction = -Vector3d.YAxis; break;
        case DefinedViewportProjection.Perspective:
        case DefinedViewportProjection.TwoPointPerspective: direction = new Vector3d(-1, 1, -1); break;
        default: return false;
      }
      IsParallelProjection = projection != DefinedViewportProjection.Perspective && projection != DefinedViewportProjection.TwoPointPerspective;
      CameraDirection = direction;
      CameraUp = up;
      CameraLocation = Point3d.Origin - direction * 50;
      if (!string.IsNullOrEmpty(viewName)) Name = viewName;
      if (updateConstructionPlane)
      {
        var x = Vector3d.CrossProduct(up, -direction);
        m_cplane = new Plane(Point3d.Origin, x, up);
      }
      ChangeCounter++;
      return true;
    }
    /// <summary>Turns the camera to an isometric parallel projection.</summary>
    public bool SetProjection(IsometricCamera isometricCamera, string viewName, bool updateConstructionPlane)
    {
      Vector3d direction;
      switch (isometricCamera)
      {
        case IsometricCamera.SWNE: direction = new Vector3d(1, 1, -1); break;
        case IsometricCamera.SENW: direction = new Vector3d(-1, 1, -1); break;
        case IsometricCamera.NESW: direction = new Vector3d(-1, -1, -1); break;
        case IsometricCamera.NWSE: direction = new Vector3d(1, -1, -1); break;
        default: return false;
      }
      IsParallelProjection = true;
      CameraDirection = direction;
      CameraUp = Vector3d.ZAxis;
      CameraLocation = Point3d.Origin - direction * 50;
      if (!string.IsNullOrEmpty(viewName)) Name = viewName;
      if (updateConstructionPlane) m_cplane = Plane.WorldXY;
      ChangeCounter++;
      return true;
    }
    /// <summary>
    /// This stub only checks that the box is valid and does not move the camera; RhinoCommon zooms
    /// the view to the box.
    /// </summary>
    public bool ZoomBoundingBox(BoundingBox box) { return box.IsValid; }
    /// <summary>Points the camera at the target: with updateCameraLocation the camera moves along with its direction kept (a pan), else it turns from where it stands.</summary>
    public void SetCameraTarget(Point3d targetLocation, bool updateCameraLocation)
    {
      if (updateCameraLocation) CameraLocation = targetLocation - CameraDirection;
      else CameraDirection = targetLocation - CameraLocation;
      ChangeCounter++;
    }
    public Plane GetFrustumNearPlane() { return new Plane(CameraLocation, CameraDirection); }
    /// <summary>The four corners of the near clipping rectangle (left bottom, right bottom, left top, right top).</summary>
    public Point3d[] GetNearRect() { return Snapshot().GetNearPlaneCorners(); }
    public bool GetFrustumNearPlane(out Plane plane) { plane = Snapshot().FrustumNearPlane; return plane.IsValid; }
    public bool GetFrustumFarPlane(out Plane plane) { plane = Snapshot().FrustumFarPlane; return plane.IsValid; }
    /// <summary>The point's position in the view window (pixels).</summary>
    /// <summary>The line of world points seen at a client point (from the near side of the view to the far side).</summary>
    public Line ClientToWorld(Point2d clientPoint)
    {
      var xform = GetTransform(DocObjects.CoordinateSystem.Screen, DocObjects.CoordinateSystem.World);
      return new Line(xform * new Point3d(clientPoint.X, clientPoint.Y, 0), xform * new Point3d(clientPoint.X, clientPoint.Y, 1));
    }
    public Point2d WorldToClient(Point3d worldPoint) { var p = GetTransform(DocObjects.CoordinateSystem.World, DocObjects.CoordinateSystem.Screen) * worldPoint; return new Point2d(p.X, p.Y); }
    /// <summary>A view-window point on the screen: the stand-in's windows sit at the screen's origin.</summary>
    public Point2d ClientToScreen(Point2d clientPoint) { var r = ParentView?.ScreenRectangle ?? System.Drawing.Rectangle.Empty; return new Point2d(clientPoint.X + r.X, clientPoint.Y + r.Y); }
    public System.Drawing.Point ClientToScreen(System.Drawing.Point clientPoint) { var r = ParentView?.ScreenRectangle ?? System.Drawing.Rectangle.Empty; return new System.Drawing.Point(clientPoint.X + r.X, clientPoint.Y + r.Y); }
    public Transform GetTransform(DocObjects.CoordinateSystem sourceSystem, DocObjects.CoordinateSystem destinationSystem) { return Snapshot().GetXform(sourceSystem, destinationSystem); }

    double[] m_frustum; // left, right, bottom, top, near, far; null until a projection is set
    /// <summary>The viewport's camera, frustum and screen port as a viewport description.</summary>
    DocObjects.ViewportInfo Snapshot()
    {
      var vi = new DocObjects.ViewportInfo(this);
      if (m_frustum != null) vi.SetFrustum(m_frustum[0], m_frustum[1], m_frustum[2], m_frustum[3], m_frustum[4], m_frustum[5]);
      return vi;
    }
    public ViewportType ViewportType => ParentView is RhinoPageView ? ViewportType.PageViewMainViewport : ViewportType.StandardModelingViewport;
    /// <summary>
    /// updateTargetLocation is ignored in this stub; in RhinoCommon it decides whether the target
    /// point is updated along with the camera.
    /// </summary>
    public bool SetViewProjection(DocObjects.ViewportInfo projection, bool updateTargetLocation)
    {
      if (projection == null || !projection.IsValid) return false;
      IsParallelProjection = projection.IsParallelProjection;
      CameraLocation = projection.CameraLocation;
      CameraDirection = projection.CameraDirection;
      CameraUp = projection.CameraUp;
      if (projection.ScreenPort.Width > 0 && projection.ScreenPort.Height > 0) Size = projection.ScreenPort.Size;
      m_frustum = new[] { projection.FrustumLeft, projection.FrustumRight, projection.FrustumBottom, projection.FrustumTop, projection.FrustumNear, projection.FrustumFar };
      ChangeCounter++;
      return true;
    }
    public uint ChangeCounter { get; private set; }
    /// <summary>How the viewport shows clipping planes.</summary>
    public DocObjects.ViewSectionBehavior SectionBehavior { get; set; }
    /// <summary>Sets the viewport to the view: its projection and its section behaviour.</summary>
    public bool PushViewInfo(DocObjects.ViewInfo viewinfo, bool includeTraceImage)
    {
      // includeTraceImage is ignored in this stub; in RhinoCommon it decides whether the view's
      // trace image is taken over as well.
      if (viewinfo == null) return false;
      SetViewProjection(viewinfo.Viewport, false);
      SectionBehavior = viewinfo.SectionBehavior;
      ChangeCounter++;
      return true;
    }
    public bool LockedProjection { get; set; }
    public DisplayModeDescription DisplayMode { get; set; } = DisplayModeDescription.GetDisplayMode(DisplayModeDescription.WireframeId);
    public Vector3d CameraX => Snapshot().CameraX;
    public Vector3d CameraY => Snapshot().CameraY;
    public Vector3d CameraZ => Snapshot().CameraZ;
    public double Camera35mmLensLength { get { return Snapshot().Camera35mmLensLength; } set { var vi = Snapshot(); vi.Camera35mmLensLength = value; SetViewProjection(vi, false); } }
    public bool GetCameraFrame(out Plane frame) { var vi = Snapshot(); frame = new Plane(vi.CameraLocation, vi.CameraX, vi.CameraY); return vi.IsValidCamera; }
    public double ScreenPortAspect => Size.Height == 0 ? 0 : (double)Size.Width / Size.Height;
    public System.Drawing.Rectangle GetScreenPort() { return Bounds; }
    public bool GetScreenPort(out int portLeft, out int portRight, out int portBottom, out int portTop, out int portNear, out int portFar)
    {
      var b = Bounds; portLeft = b.Left; portRight = b.Right; portBottom = b.Bottom; portTop = b.Top; portNear = 0; portFar = 0; return true;
    }
    public bool GetWorldToScreenScale(Point3d pointInFrustum, out double pixelsPerUnit)
    {
      pixelsPerUnit = Snapshot().GetWorldToScreenScale(pointInFrustum);
      return pixelsPerUnit > 0;
    }
    /// <summary>The world line under the screen point, from the near to the far plane.</summary>
    public bool GetFrustumLine(double screenX, double screenY, out Line worldLine)
    {
      var s2w = Snapshot().GetXform(DocObjects.CoordinateSystem.Screen, DocObjects.CoordinateSystem.World);
      worldLine = new Line(s2w * new Point3d(screenX, screenY, 0), s2w * new Point3d(screenX, screenY, 1));
      return worldLine.IsValid;
    }
    /// <summary>World to pick-clip space: the pixel box around the point becomes the clip cube.</summary>
    public Transform GetPickTransform(System.Drawing.Point clientPoint) { return GetPickTransform(new System.Drawing.Rectangle(clientPoint.X - 1, clientPoint.Y - 1, 3, 3)); }
    public Transform GetPickTransform(int clientX, int clientY) { return GetPickTransform(new System.Drawing.Point(clientX, clientY)); }
    public Transform GetPickTransform(System.Drawing.Rectangle clientRectangle)
    {
      double w = Math.Max(1, Size.Width), h = Math.Max(1, Size.Height);
      double cx = 2 * (clientRectangle.Left + 0.5 * clientRectangle.Width) / w - 1, cy = 1 - 2 * (clientRectangle.Top + 0.5 * clientRectangle.Height) / h;
      var pick = Transform.Identity;
      pick.M00 = w / Math.Max(1, clientRectangle.Width); pick.M03 = -cx * pick.M00;
      pick.M11 = h / Math.Max(1, clientRectangle.Height); pick.M13 = -cy * pick.M11;
      return pick * Snapshot().GetXform(DocObjects.CoordinateSystem.World, DocObjects.CoordinateSystem.Clip);
    }
    /// <summary>True when the point (or box) is inside the view frustum.</summary>
    public bool IsVisible(Point3d point)
    {
      var clip = Snapshot().GetXform(DocObjects.CoordinateSystem.World, DocObjects.CoordinateSystem.Clip) * point;
      return Math.Abs(clip.X) <= 1 && Math.Abs(clip.Y) <= 1 && Math.Abs(clip.Z) <= 1;
    }
    public bool IsVisible(BoundingBox bbox)
    {
      if (!bbox.IsValid) return false;
      foreach (var c in bbox.GetCorners()) if (IsVisible(c)) return true;
      return IsVisible(bbox.Center);
    }

    readonly System.Collections.Generic.Dictionary<string, string> m_user_strings = new System.Collections.Generic.Dictionary<string, string>();
    public bool SetUserString(string key, string value) { if (key == null) return false; if (value == null) m_user_strings.Remove(key); else m_user_strings[key] = value; return true; }
    public string GetUserString(string key) { m_user_strings.TryGetValue(key ?? string.Empty, out var v); return v; }
    public int UserStringCount => m_user_strings.Count;
    public System.Collections.Specialized.NameValueCollection GetUserStrings()
    {
      var c = new System.Collections.Specialized.NameValueCollection();
      foreach (var kv in m_user_strings) c.Add(kv.Key, kv.Value);
      return c;
    }
    public bool SetUserStrings(System.Collections.Specialized.NameValueCollection strings) { if (strings != null) foreach (string k in strings.AllKeys) SetUserString(k, strings[k]); return true; }
    public bool SetUserStrings(System.Collections.Generic.IEnumerable<System.Collections.Generic.KeyValuePair<string, string>> strings) { return SetUserStrings(strings, true); }
    public bool SetUserStrings(System.Collections.Generic.IEnumerable<System.Collections.Generic.KeyValuePair<string, string>> strings, bool append) { if (!append) m_user_strings.Clear(); if (strings != null) foreach (var pair in strings) SetUserString(pair.Key, pair.Value); return true; }
    public bool DeleteUserString(string key) { return m_user_strings.Remove(key ?? string.Empty); }
    public override string ToString() { return Name; }
  }
}
