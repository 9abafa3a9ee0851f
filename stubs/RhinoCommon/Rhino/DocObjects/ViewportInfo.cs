// Stand-in for the host's viewport description: camera frame, view frustum and screen port, with the
// world/camera/clip/screen transforms computed from them.
using System;
using System.Drawing;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
  [Serializable]
  public class ViewportInfo : Runtime.CommonObject
  {
    Point3d m_location = new Point3d(0, 0, 100);
    Vector3d m_direction = -Vector3d.ZAxis, m_up = Vector3d.YAxis;
    double m_left = -20, m_right = 20, m_bottom = -20, m_top = 20, m_near = 0.1, m_far = 1000;
    Rectangle m_port = new Rectangle(0, 0, 1000, 1000);
    bool m_parallel = true, m_two_point;

    public ViewportInfo() { Id = Guid.NewGuid(); }
    public ViewportInfo(ViewportInfo other)
    {
      Id = other.Id; m_location = other.m_location; m_direction = other.m_direction; m_up = other.m_up;
      m_left = other.m_left; m_right = other.m_right; m_bottom = other.m_bottom; m_top = other.m_top; m_near = other.m_near; m_far = other.m_far;
      m_port = other.m_port; m_parallel = other.m_parallel; m_two_point = other.m_two_point; TargetPoint = other.TargetPoint;
    }
    /// <summary>
    /// The frustum keeps its default values here instead of taking the viewport's, unlike
    /// RhinoCommon, which copies the viewport's whole projection, frustum included.
    /// </summary>
    public ViewportInfo(Display.RhinoViewport rhinoViewport) : this()
    {
      if (rhinoViewport == null) return;
      Id = rhinoViewport.Id;
      m_parallel = rhinoViewport.IsParallelProjection;
      SetCameraLocation(rhinoViewport.CameraLocation);
      SetCameraDirection(rhinoViewport.CameraDirection);
      var up = rhinoViewport.CameraUp;
      if (Vector3d.CrossProduct(rhinoViewport.CameraDirection, up).IsZero) up = Math.Abs(rhinoViewport.CameraDirection.Z) > 0.5 ? Vector3d.YAxis : Vector3d.ZAxis;
      SetCameraUp(up);
      if (rhinoViewport.Size.Width > 0 && rhinoViewport.Size.Height > 0) m_port = new Rectangle(0, 0, rhinoViewport.Size.Width, rhinoViewport.Size.Height);
      TargetPoint = rhinoViewport.CameraTarget;
    }

    public Guid Id { get; set; }
    public double PerspectiveMinNearDist { get; set; } = 0.001;
    /// <summary>
    /// The three lock flags are only stored: the setters below never read them, whereas in
    /// RhinoCommon a locked camera location, direction or up vector is left unchanged by its
    /// setter.
    /// </summary>
    public bool IsCameraLocationLocked { get; set; }
    public bool IsCameraDirectionLocked { get; set; }
    public bool IsCameraUpLocked { get; set; }
    double[] m_view_scale = { 1, 1, 1 };
    /// <summary>Extra scaling of the view along the camera X, Y and Z axes.</summary>
    public double[] GetViewScale() { return (double[])m_view_scale.Clone(); }
    public void SetViewScale(double scaleX, double scaleY) { m_view_scale = new[] { scaleX, scaleY, 1.0 }; }
    public override bool IsValid => IsValidCamera && IsValidFrustum;
    public bool IsValidCamera => m_location.IsValid && !m_direction.IsZero && !m_up.IsZero && Vector3d.CrossProduct(m_direction, m_up).Length > 0;
    public bool IsValidFrustum => m_left < m_right && m_bottom < m_top && m_near > 0 && m_near < m_far;

    public bool IsParallelProjection { get { return m_parallel; } set { m_parallel = value; if (value) m_two_point = false; } }
    public bool IsPerspectiveProjection { get { return !m_parallel; } set { IsParallelProjection = !value; } }
    public bool IsTwoPointPerspectiveProjection => !m_parallel && m_two_point;
    /// <summary>Whether the parallel view is seen as reflected in a mirror (a reflected ceiling plan).</summary>
    public bool IsParallelReflectedProjection { get; private set; }
    public bool ChangeToParallelReflectedProjection()
    {
      if (!ChangeToParallelProjection(true)) return false;
      IsParallelReflectedProjection = true;
      return true;
    }
    /// <summary>
    /// symmetricFrustum is ignored here, so an off-centre frustum stays off-centre; in RhinoCommon
    /// true makes the resulting frustum symmetric about the camera direction.
    /// </summary>
    public bool ChangeToParallelProjection(bool symmetricFrustum)
    {
      if (m_parallel) return true;
      double d = TargetDistance(true), s = d / m_near;
      m_left *= s; m_right *= s; m_bottom *= s; m_top *= s;
      m_parallel = true; m_two_point = false;
      return true;
    }
    /// <summary>
    /// symmetricFrustum and lensLength are ignored: the frustum is only rescaled by near over
    /// target distance, whereas RhinoCommon uses the given 35 mm lens length when changing from
    /// parallel to perspective.
    /// </summary>
    public bool ChangeToPerspectiveProjection(double targetDistance, bool symmetricFrustum, double lensLength)
    {
      if (!m_parallel) return true;
      double d = targetDistance > 0 ? targetDistance : TargetDistance(true);
      if (d <= 0) d = 1;
      double s = m_near / d;
      m_left *= s; m_right *= s; m_bottom *= s; m_top *= s;
      m_parallel = false; IsParallelReflectedProjection = false;
      return true;
    }
    /// <summary>
    /// lensLength is passed on to ChangeToPerspectiveProjection, which ignores it in this stub,
    /// unlike RhinoCommon.
    /// </summary>
    public bool ChangeToTwoPointPerspectiveProjection(double targetDistance, Vector3d up, double lensLength)
    {
      ChangeToPerspectiveProjection(targetDistance, true, lensLength);
      m_two_point = true;
      return SetCameraUp(up);
    }

    public Point3d CameraLocation => m_location;
    public Vector3d CameraDirection => m_direction;
    public Vector3d CameraUp => m_up;
    public bool SetCameraLocation(Point3d location) { if (!location.IsValid) return false; m_location = location; return true; }
    public bool SetCameraDirection(Vector3d direction) { if (direction.IsZero) return false; m_direction = direction; return true; }
    public bool SetCameraUp(Vector3d up) { if (up.IsZero) return false; m_up = up; return true; }
    /// <summary>Camera frame: X to the right, Y up, Z backwards (opposite the view direction).</summary>
    public Vector3d CameraZ { get { var z = -m_direction; z.Unitize(); return z; } }
    public Vector3d CameraX { get { var x = Vector3d.CrossProduct(m_up, CameraZ); x.Unitize(); return x; } }
    public Vector3d CameraY { get { var y = Vector3d.CrossProduct(CameraZ, CameraX); y.Unitize(); return y; } }
    public bool GetCameraFrame(out Point3d location, out Vector3d cameraX, out Vector3d cameraY, out Vector3d cameraZ)
    {
      location = m_location; cameraX = CameraX; cameraY = CameraY; cameraZ = CameraZ;
      return IsValidCamera;
    }
    public bool GetCameraAngles(out double halfDiagonalAngleRadians, out double halfVerticalAngleRadians, out double halfHorizontalAngleRadians)
    {
      double n = m_parallel ? TargetDistance(true) : m_near;
      if (n <= 0) n = m_near;
      double w = 0.5 * (m_right - m_left), h = 0.5 * (m_top - m_bottom);
      halfHorizontalAngleRadians = Math.Atan(w / n); halfVerticalAngleRadians = Math.Atan(h / n); halfDiagonalAngleRadians = Math.Atan(Math.Sqrt(w * w + h * h) / n);
      return IsValid;
    }

    Point3d m_target = Point3d.Unset;
    public Point3d TargetPoint { get { return m_target.IsValid ? m_target : m_location + m_direction; } set { m_target = value; } }
    public double TargetDistance(bool useFrustumCenterFallback)
    {
      var v = TargetPoint - m_location;
      double d = v * CameraZ * -1.0;
      if (d > 0) return d;
      return useFrustumCenterFallback ? 0.5 * (m_near + m_far) : RhinoMath.UnsetValue;
    }

    public double FrustumLeft => m_left;
    public double FrustumRight => m_right;
    public double FrustumBottom => m_bottom;
    public double FrustumTop => m_top;
    public double FrustumNear => m_near;
    public double FrustumFar => m_far;
    public double FrustumWidth => m_right - m_left;
    public double FrustumHeight => m_top - m_bottom;
    /// <summary>Width over height of the frustum; setting it keeps the height and centre and changes the width.</summary>
    public double FrustumAspect
    {
      get { return FrustumHeight > 0 ? FrustumWidth / FrustumHeight : 0; }
      set
      {
        if (!(value > 0)) return;
        double cx = 0.5 * (m_left + m_right), half = 0.5 * value * FrustumHeight;
        m_left = cx - half; m_right = cx + half;
      }
    }
    public Point3d FrustumCenter => m_location + (-CameraZ) * (0.5 * (m_near + m_far)) + CameraX * (0.5 * (m_left + m_right)) * (m_parallel ? 1 : 0.5 * (m_near + m_far) / m_near) + CameraY * (0.5 * (m_bottom + m_top)) * (m_parallel ? 1 : 0.5 * (m_near + m_far) / m_near);
    public bool IsFrustumLeftRightSymmetric => Math.Abs(m_left + m_right) <= RhinoMath.ZeroTolerance * Math.Max(1, Math.Abs(m_right));
    public bool IsFrustumTopBottomSymmetric => Math.Abs(m_bottom + m_top) <= RhinoMath.ZeroTolerance * Math.Max(1, Math.Abs(m_top));
    public bool SetFrustum(double left, double right, double bottom, double top, double nearDistance, double farDistance)
    {
      if (!(left < right && bottom < top && nearDistance > 0 && nearDistance < farDistance)) return false;
      m_left = left; m_right = right; m_bottom = bottom; m_top = top; m_near = nearDistance; m_far = farDistance;
      return true;
    }
    public bool GetFrustum(out double left, out double right, out double bottom, out double top, out double nearDistance, out double farDistance)
    {
      left = m_left; right = m_right; bottom = m_bottom; top = m_top; nearDistance = m_near; farDistance = m_far;
      return IsValidFrustum;
    }
    /// <summary>Sets the near and far distances and puts the target at the target distance along the camera direction (the minimum near values are not modelled).</summary>
    public bool SetFrustumNearFar(double nearDistance, double farDistance, double minNearDistance, double minNearOverFar, double targetDistance)
    {
      if (!SetFrustumNearFar(nearDistance, farDistance)) return false;
      if (targetDistance > 0) { var d = m_direction; d.Unitize(); TargetPoint = m_location + targetDistance * d; }
      return true;
    }
    public bool SetFrustumNearFar(double nearDistance, double farDistance)
    {
      if (!(nearDistance > 0 && nearDistance < farDistance)) return false;
      if (!m_parallel) { double s = nearDistance / m_near; m_left *= s; m_right *= s; m_bottom *= s; m_top *= s; }
      m_near = nearDistance; m_far = farDistance;
      return true;
    }
    public Plane FrustumNearPlane => new Plane(m_location - CameraZ * m_near, CameraX, CameraY);
    public Plane FrustumFarPlane => new Plane(m_location - CameraZ * m_far, CameraX, CameraY);
    Point3d Corner(double x, double y, double depth)
    {
      double s = m_parallel ? 1.0 : depth / m_near;
      return m_location + CameraX * (x * s) + CameraY * (y * s) - CameraZ * depth;
    }
    Plane SidePlane(Point3d a, Point3d b, Point3d c) { return new Plane(a, b, c); }
    public Plane FrustumLeftPlane => SidePlane(Corner(m_left, m_bottom, m_near), Corner(m_left, m_bottom, m_far), Corner(m_left, m_top, m_near));
    public Plane FrustumRightPlane => SidePlane(Corner(m_right, m_top, m_near), Corner(m_right, m_top, m_far), Corner(m_right, m_bottom, m_near));
    public Plane FrustumBottomPlane => SidePlane(Corner(m_right, m_bottom, m_near), Corner(m_right, m_bottom, m_far), Corner(m_left, m_bottom, m_near));
    public Plane FrustumTopPlane => SidePlane(Corner(m_left, m_top, m_near), Corner(m_left, m_top, m_far), Corner(m_right, m_top, m_near));
    /// <summary>Corners in the order left-bottom, right-bottom, left-top, right-top.</summary>
    public Point3d[] GetNearPlaneCorners() { return new[] { Corner(m_left, m_bottom, m_near), Corner(m_right, m_bottom, m_near), Corner(m_left, m_top, m_near), Corner(m_right, m_top, m_near) }; }
    public Point3d[] GetFarPlaneCorners() { return new[] { Corner(m_left, m_bottom, m_far), Corner(m_right, m_bottom, m_far), Corner(m_left, m_top, m_far), Corner(m_right, m_top, m_far) }; }
    public Point3d[] GetFramePlaneCorners(double depth) { return new[] { Corner(m_left, m_bottom, depth), Corner(m_right, m_bottom, depth), Corner(m_left, m_top, depth), Corner(m_right, m_top, depth) }; }
    public double Camera35mmLensLength
    {
      get { GetCameraAngles(out _, out _, out double half); return half > 0 ? 18.0 / Math.Tan(half) : 50.0; }
      set { if (value <= 0 || m_parallel) return; double w = 0.5 * (m_right - m_left), h = 0.5 * (m_top - m_bottom); double halfW = m_near * 18.0 / value; double s = halfW / w; m_left *= s; m_right *= s; m_bottom *= s; m_top *= s; }
    }

    public Rectangle ScreenPort { get { return m_port; } set { m_port = value; } }
    public double ScreenPortAspect => m_port.Height != 0 ? (double)m_port.Width / m_port.Height : 0;
    public Rectangle GetScreenPort() { return m_port; }
    /// <summary>
    /// near and far always come back as 0 and 1, and the SetScreenPort overloads drop the near and
    /// far they are given, unlike RhinoCommon, which keeps them with the port.
    /// </summary>
    public Rectangle GetScreenPort(out int near, out int far) { near = 0; far = 1; return m_port; }
    public bool SetScreenPort(Rectangle windowRectangle) { return SetScreenPort(windowRectangle, 0, 1); }
    public bool SetScreenPort(Rectangle windowRectangle, int near, int far) { if (windowRectangle.Width == 0 || windowRectangle.Height == 0) return false; m_port = windowRectangle; return true; }
    public bool SetScreenPort(int left, int right, int bottom, int top, int near, int far) { return SetScreenPort(Rectangle.FromLTRB(left, top, right, bottom), near, far); }

    /// <summary>World/camera/clip/screen transforms from the camera frame, frustum and screen port.</summary>
    public Transform GetXform(CoordinateSystem sourceSystem, CoordinateSystem destinationSystem)
    {
      if (sourceSystem == destinationSystem) return Transform.Identity;
      int s = (int)sourceSystem, d = (int)destinationSystem;
      var t = Transform.Identity;
      if (s < d) for (int i = s; i < d; i++) t = Step(i, i + 1) * t;
      else for (int i = s; i > d; i--) t = Step(i, i - 1) * t;
      return t;
    }
    Transform Step(int from, int to)
    {
      switch (from * 10 + to)
      {
        case 01: return WorldToCamera();
        case 10: return Inverse(WorldToCamera());
        case 12: return CameraToClip();
        case 21: return Inverse(CameraToClip());
        case 23: return ClipToScreen();
        case 32: return Inverse(ClipToScreen());
      }
      return Transform.Identity;
    }
    static Transform Inverse(Transform t) { return t.TryGetInverse(out Transform inv) ? inv : Transform.Unset; }
    Transform WorldToCamera()
    {
      var x = CameraX; var y = CameraY; var z = CameraZ;
      var t = Transform.Identity;
      t.M00 = x.X; t.M01 = x.Y; t.M02 = x.Z; t.M03 = -(x.X * m_location.X + x.Y * m_location.Y + x.Z * m_location.Z);
      t.M10 = y.X; t.M11 = y.Y; t.M12 = y.Z; t.M13 = -(y.X * m_location.X + y.Y * m_location.Y + y.Z * m_location.Z);
      t.M20 = z.X; t.M21 = z.Y; t.M22 = z.Z; t.M23 = -(z.X * m_location.X + z.Y * m_location.Y + z.Z * m_location.Z);
      return t;
    }
    Transform CameraToClip()
    {
      double l = m_left, r = m_right, b = m_bottom, tp = m_top, n = m_near, f = m_far;
      var t = new Transform(0.0);
      if (m_parallel)
      {
        t.M00 = 2 / (r - l); t.M03 = -(r + l) / (r - l);
        t.M11 = 2 / (tp - b); t.M13 = -(tp + b) / (tp - b);
        t.M22 = -2 / (f - n); t.M23 = -(f + n) / (f - n);
        t.M33 = 1;
      }
      else
      {
        t.M00 = 2 * n / (r - l); t.M02 = (r + l) / (r - l);
        t.M11 = 2 * n / (tp - b); t.M12 = (tp + b) / (tp - b);
        t.M22 = -(f + n) / (f - n); t.M23 = -2 * f * n / (f - n);
        t.M32 = -1; t.M33 = 0;
      }
      return t;
    }
    Transform ClipToScreen()
    {
      var t = Transform.Identity;
      t.M00 = 0.5 * m_port.Width; t.M03 = m_port.Left + 0.5 * m_port.Width;
      t.M11 = -0.5 * m_port.Height; t.M13 = m_port.Top + 0.5 * m_port.Height;
      t.M22 = 0.5; t.M23 = 0.5;
      return t;
    }

    /// <summary>Pixels per world unit at the point.</summary>
    public double GetWorldToScreenScale(Point3d pointInFrustum)
    {
      double depth = -((pointInFrustum - m_location) * CameraZ);
      double width = FrustumWidth;
      if (!m_parallel) width *= depth / m_near;
      return width > 0 ? m_port.Width / width : 0;
    }

    public bool TransformCamera(Transform xform)
    {
      var loc = xform * m_location; var dir = xform * m_direction; var up = xform * m_up;
      if (!loc.IsValid || dir.IsZero || up.IsZero) return false;
      m_location = loc; m_direction = dir; m_up = up;
      if (m_target.IsValid) m_target = xform * m_target;
      return true;
    }
    public bool DollyExtents(BoundingBox cameraCoordinateBoundingBox, double border)
    {
      if (!cameraCoordinateBoundingBox.IsValid) return false;
      var w2c = WorldToCamera();
      var min = cameraCoordinateBoundingBox.Min; var max = cameraCoordinateBoundingBox.Max;
      double cx = 0.5 * (min.X + max.X), cy = 0.5 * (min.Y + max.Y);
      // A border above 1 enlarges the frame by that factor; a smaller one leaves it tight.
      double scale = border > 1.0 ? border : 1.0;
      double hw = 0.5 * (max.X - min.X) * scale, hh = 0.5 * (max.Y - min.Y) * scale;
      double aspect = FrustumAspect > 0 ? FrustumAspect : 1;
      if (hw / hh < aspect) hw = hh * aspect; else hh = hw / aspect;
      m_location = m_location + CameraX * cx + CameraY * cy;
      if (m_parallel) return SetFrustum(-hw, hw, -hh, hh, m_near, m_far);
      double dist = hh * m_near / (0.5 * FrustumHeight);
      m_location = m_location + CameraZ * (dist + max.Z);
      return true;
    }
    public bool Extents(double halfViewAngleRadians, BoundingBox bbox)
    {
      if (!bbox.IsValid) return false;
      var c = bbox.Center; double r = 0.5 * bbox.Diagonal.Length;
      if (r <= 0) r = 1;
      double dist = m_parallel ? 2 * r : r / Math.Sin(Math.Max(1e-6, halfViewAngleRadians));
      m_location = c + CameraZ * dist;
      m_target = c;
      double aspect = FrustumAspect > 0 ? FrustumAspect : 1;
      double n = Math.Max(1e-3, dist - r * 1.5), f = dist + r * 1.5;
      double h = m_parallel ? r : n * Math.Tan(halfViewAngleRadians);
      return SetFrustum(-h * aspect, h * aspect, -h, h, n, f);
    }
  }
}
