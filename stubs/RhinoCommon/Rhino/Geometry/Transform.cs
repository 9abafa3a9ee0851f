// Stand-in for the host's 4x4 transformation matrix: real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Transform : IEquatable<Transform>
  {
    public double M00, M01, M02, M03, M10, M11, M12, M13, M20, M21, M22, M23, M30, M31, M32, M33;

    public Transform(double diagonalValue) : this()
    {
      M00 = M11 = M22 = diagonalValue; M33 = 1.0;
    }

    public static Transform Identity => new Transform(1.0);
    public static Transform ZeroTransformation => new Transform();
    public static Transform Unset
    {
      get
      {
        var t = new Transform();
        for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) t[r, c] = RhinoMath.UnsetValue;
        return t;
      }
    }

    /// <summary>
    /// The eigen decomposition of the symmetric upper 3x3 block (Jacobi rotations): the columns of
    /// eigenvectors hold the unit eigenvectors, eigenvalues their values in the same order.
    /// </summary>
    public bool DecomposeSymmetric(out Transform eigenvectors, out Vector3d eigenvalues)
    {
      var a = new double[3, 3];
      for (int i = 0; i < 3; i++) for (int j = 0; j < 3; j++) a[i, j] = this[i, j];
      var v = new double[3, 3] { { 1, 0, 0 }, { 0, 1, 0 }, { 0, 0, 1 } };
      for (int sweep = 0; sweep < 50; sweep++)
      {
        double off = Math.Abs(a[0, 1]) + Math.Abs(a[0, 2]) + Math.Abs(a[1, 2]);
        if (off < 1e-15) break;
        for (int p = 0; p < 2; p++)
          for (int q = p + 1; q < 3; q++)
          {
            if (Math.Abs(a[p, q]) < 1e-300) continue;
            double theta = (a[q, q] - a[p, p]) / (2 * a[p, q]);
            double t = Math.Sign(theta == 0 ? 1 : theta) / (Math.Abs(theta) + Math.Sqrt(theta * theta + 1));
            double c = 1 / Math.Sqrt(t * t + 1), s = t * c;
            for (int k = 0; k < 3; k++)
            {
              double akp = a[k, p], akq = a[k, q];
              a[k, p] = c * akp - s * akq; a[k, q] = s * akp + c * akq;
            }
            for (int k = 0; k < 3; k++)
            {
              double apk = a[p, k], aqk = a[q, k];
              a[p, k] = c * apk - s * aqk; a[q, k] = s * apk + c * aqk;
            }
            for (int k = 0; k < 3; k++)
            {
              double vkp = v[k, p], vkq = v[k, q];
              v[k, p] = c * vkp - s * vkq; v[k, q] = s * vkp + c * vkq;
            }
          }
      }
      eigenvectors = Identity;
      for (int i = 0; i < 3; i++) for (int j = 0; j < 3; j++) eigenvectors[i, j] = v[i, j];
      eigenvalues = new Vector3d(a[0, 0], a[1, 1], a[2, 2]);
      return eigenvalues.IsValid;
    }
    public double this[int row, int column]
    {
      get
      {
        switch (row * 4 + column)
        {
          case 0: return M00; case 1: return M01; case 2: return M02; case 3: return M03;
          case 4: return M10; case 5: return M11; case 6: return M12; case 7: return M13;
          case 8: return M20; case 9: return M21; case 10: return M22; case 11: return M23;
          case 12: return M30; case 13: return M31; case 14: return M32; case 15: return M33;
        }
        throw new IndexOutOfRangeException();
      }
      set
      {
        switch (row * 4 + column)
        {
          case 0: M00 = value; break; case 1: M01 = value; break; case 2: M02 = value; break; case 3: M03 = value; break;
          case 4: M10 = value; break; case 5: M11 = value; break; case 6: M12 = value; break; case 7: M13 = value; break;
          case 8: M20 = value; break; case 9: M21 = value; break; case 10: M22 = value; break; case 11: M23 = value; break;
          case 12: M30 = value; break; case 13: M31 = value; break; case 14: M32 = value; break; case 15: M33 = value; break;
          default: throw new IndexOutOfRangeException();
        }
      }
    }

    public bool IsIdentity => this == Identity;
    public bool IsValid
    {
      get
      {
        for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) if (!RhinoMath.IsValidDouble(this[r, c])) return false;
        return true;
      }
    }
    public bool IsZero
    {
      get
      {
        for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) if (this[r, c] != 0) return false;
        return true;
      }
    }

    public double Determinant
    {
      get
      {
        double[,] m = ToArray();
        return Det4(m);
      }
    }

    /// <summary>1 if the transform keeps orientation, -1 if it mirrors, 0 if singular.</summary>
    public TransformSimilarityType SimilarityType
    {
      get
      {
        // Here only the sign of the upper 3x3 determinant decides the result. The host returns
        // NotSimilarity for any transform that is not a rotation, a uniform scale and a
        // translation. So a non-uniform scale such as (2, 1, 1), whose determinant is 2, gives
        // OrientationPreserving in this stub but NotSimilarity in the host.
        double det = M00 * (M11 * M22 - M12 * M21) - M01 * (M10 * M22 - M12 * M20) + M02 * (M10 * M21 - M11 * M20);
        if (Math.Abs(det) < RhinoMath.ZeroTolerance) return TransformSimilarityType.NotSimilarity;
        return det > 0 ? TransformSimilarityType.OrientationPreserving : TransformSimilarityType.OrientationReversing;
      }
    }

    double[,] ToArray()
    {
      var m = new double[4, 4];
      for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) m[r, c] = this[r, c];
      return m;
    }

    static double Det3(double a, double b, double c, double d, double e, double f, double g, double h, double i)
    {
      return a * (e * i - f * h) - b * (d * i - f * g) + c * (d * h - e * g);
    }

    static double Det4(double[,] m)
    {
      double det = 0;
      for (int c = 0; c < 4; c++)
      {
        var sub = new double[9];
        int k = 0;
        for (int r = 1; r < 4; r++) for (int cc = 0; cc < 4; cc++) if (cc != c) sub[k++] = m[r, cc];
        double minor = Det3(sub[0], sub[1], sub[2], sub[3], sub[4], sub[5], sub[6], sub[7], sub[8]);
        det += ((c % 2 == 0) ? 1 : -1) * m[0, c] * minor;
      }
      return det;
    }

    public bool TryGetInverse(out Transform inverse)
    {
      var a = ToArray();
      var inv = new double[4, 4];
      for (int i = 0; i < 4; i++) inv[i, i] = 1;
      for (int col = 0; col < 4; col++)
      {
        int pivot = col;
        for (int r = col + 1; r < 4; r++) if (Math.Abs(a[r, col]) > Math.Abs(a[pivot, col])) pivot = r;
        if (Math.Abs(a[pivot, col]) < 1e-14) { inverse = Unset; return false; }
        if (pivot != col)
          for (int c = 0; c < 4; c++)
          {
            double t = a[col, c]; a[col, c] = a[pivot, c]; a[pivot, c] = t;
            t = inv[col, c]; inv[col, c] = inv[pivot, c]; inv[pivot, c] = t;
          }
        double p = a[col, col];
        for (int c = 0; c < 4; c++) { a[col, c] /= p; inv[col, c] /= p; }
        for (int r = 0; r < 4; r++)
        {
          if (r == col) continue;
          double f = a[r, col];
          if (f == 0) continue;
          for (int c = 0; c < 4; c++) { a[r, c] -= f * a[col, c]; inv[r, c] -= f * inv[col, c]; }
        }
      }
      inverse = new Transform();
      for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) inverse[r, c] = inv[r, c];
      return true;
    }

    public Transform Transpose()
    {
      var t = new Transform();
      for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) t[c, r] = this[r, c];
      return t;
    }

    /// <summary>Mapping primitive placement: scale by the size, rotate about X, Y then Z (radians), then move by the offset.</summary>
    public static Transform TextureMapping(Vector3d offset, Vector3d size, Vector3d rotation)
    {
      var s = Scale(Plane.WorldXY, size.X, size.Y, size.Z);
      var rx = Rotation(rotation.X, Vector3d.XAxis, Point3d.Origin);
      var ry = Rotation(rotation.Y, Vector3d.YAxis, Point3d.Origin);
      var rz = Rotation(rotation.Z, Vector3d.ZAxis, Point3d.Origin);
      return Translation(offset) * rz * ry * rx * s;
    }
    /// <summary>
    /// The inverse of TextureMapping: the offset, size and X, Y, Z rotation (radians) of this
    /// mapping placement. False when the linear part is not a rotation times an axis scale.
    /// </summary>
    public bool DecomposeTextureMapping(out Vector3d translation, out Vector3d scale, out Vector3d rotation)
    {
      translation = new Vector3d(M03, M13, M23); scale = Vector3d.Zero; rotation = Vector3d.Zero;
      if (M30 != 0 || M31 != 0 || M32 != 0 || M33 == 0) return false;
      var c0 = new Vector3d(M00, M10, M20); var c1 = new Vector3d(M01, M11, M21); var c2 = new Vector3d(M02, M12, M22);
      double sx = c0.Length, sy = c1.Length, sz = c2.Length;
      if (sx == 0 || sy == 0 || sz == 0) return false;
      // a mirror is carried by a negative Z size
      if (Det3(M00, M01, M02, M10, M11, M12, M20, M21, M22) < 0) sz = -sz;
      scale = new Vector3d(sx, sy, sz);
      // R = Rz * Ry * Rx; its columns are the scaled columns divided by the sizes
      double r00 = M00 / sx, r10 = M10 / sx, r20 = M20 / sx, r21 = M21 / sy, r22 = M22 / sz, r01 = M01 / sy, r11 = M11 / sy;
      double ry = Math.Asin(Math.Max(-1.0, Math.Min(1.0, -r20)));
      double rx, rz;
      if (Math.Abs(Math.Cos(ry)) > 1e-12) { rx = Math.Atan2(r21, r22); rz = Math.Atan2(r10, r00); }
      else { rx = 0; rz = Math.Atan2(-r01, r11); }
      rotation = new Vector3d(rx, ry, rz);
      return true;
    }
    /// <summary>True when the linear part is a rotation times one scale (a similarity).</summary>
    public bool IsUniformlyScaled()
    {
      var c0 = new Vector3d(M00, M10, M20); var c1 = new Vector3d(M01, M11, M21); var c2 = new Vector3d(M02, M12, M22);
      double l0 = c0.Length, l1 = c1.Length, l2 = c2.Length;
      double tol = RhinoMath.SqrtEpsilon * Math.Max(1.0, Math.Max(l0, Math.Max(l1, l2)));
      if (M30 != 0 || M31 != 0 || M32 != 0 || l0 <= tol) return false;
      return Math.Abs(l0 - l1) <= tol && Math.Abs(l0 - l2) <= tol && Math.Abs(c0 * c1) <= tol * l0 && Math.Abs(c0 * c2) <= tol * l0 && Math.Abs(c1 * c2) <= tol * l0;
    }

    /// <summary>
    /// Splits an affine transform into a translation and a linear part L = R * Q * D * Q^T, with R a
    /// proper rotation, Q orthogonal and D diagonal (the polar decomposition of L, then the
    /// eigen-decomposition of its symmetric part).
    /// </summary>
    public bool DecomposeAffine(out Vector3d translation, out Transform rotation, out Transform orthogonal, out Vector3d diagonal)
    {
      translation = new Vector3d(M03, M13, M23);
      rotation = Identity; orthogonal = Identity; diagonal = Vector3d.Zero;
      if (M30 != 0 || M31 != 0 || M32 != 0 || M33 == 0) return false;
      var L = new double[3, 3] { { M00, M01, M02 }, { M10, M11, M12 }, { M20, M21, M22 } };
      double det = Det3(M00, M01, M02, M10, M11, M12, M20, M21, M22);
      if (Math.Abs(det) < 1e-30) return false;
      // polar decomposition of L (or -L when it mirrors, so that R is a proper rotation)
      double sign = det < 0 ? -1 : 1;
      var R = new double[3, 3];
      for (int i = 0; i < 3; i++) for (int j = 0; j < 3; j++) R[i, j] = sign * L[i, j];
      for (int it = 0; it < 100; it++)
      {
        var inv = Inverse3(R);
        if (inv == null) return false;
        double change = 0;
        var next = new double[3, 3];
        for (int i = 0; i < 3; i++) for (int j = 0; j < 3; j++) { next[i, j] = 0.5 * (R[i, j] + inv[j, i]); change += Math.Abs(next[i, j] - R[i, j]); }
        R = next;
        if (change < 1e-15) break;
      }
      // S = R^T L, symmetric
      var S = new double[3, 3];
      for (int i = 0; i < 3; i++) for (int j = 0; j < 3; j++) { double v = 0; for (int k = 0; k < 3; k++) v += R[k, i] * L[k, j]; S[i, j] = v; }
      var Q = new double[3, 3] { { 1, 0, 0 }, { 0, 1, 0 }, { 0, 0, 1 } };
      for (int sweep = 0; sweep < 50; sweep++)
      {
        double off = Math.Abs(S[0, 1]) + Math.Abs(S[0, 2]) + Math.Abs(S[1, 2]);
        if (off < 1e-15) break;
        for (int p = 0; p < 2; p++)
          for (int q = p + 1; q < 3; q++)
          {
            if (Math.Abs(S[p, q]) < 1e-300) continue;
            double theta = 0.5 * Math.Atan2(2 * S[p, q], S[q, q] - S[p, p]);
            double c = Math.Cos(theta), sn = Math.Sin(theta);
            for (int k = 0; k < 3; k++) { double a = S[k, p], b = S[k, q]; S[k, p] = c * a - sn * b; S[k, q] = sn * a + c * b; }
            for (int k = 0; k < 3; k++) { double a = S[p, k], b = S[q, k]; S[p, k] = c * a - sn * b; S[q, k] = sn * a + c * b; }
            for (int k = 0; k < 3; k++) { double a = Q[k, p], b = Q[k, q]; Q[k, p] = c * a - sn * b; Q[k, q] = sn * a + c * b; }
          }
      }
      diagonal = new Vector3d(S[0, 0], S[1, 1], S[2, 2]);
      for (int i = 0; i < 3; i++) for (int j = 0; j < 3; j++) { rotation[i, j] = R[i, j]; orthogonal[i, j] = Q[i, j]; }
      return true;
    }

    static double[,] Inverse3(double[,] m)
    {
      double det = Det3(m[0, 0], m[0, 1], m[0, 2], m[1, 0], m[1, 1], m[1, 2], m[2, 0], m[2, 1], m[2, 2]);
      if (Math.Abs(det) < 1e-300) return null;
      var r = new double[3, 3];
      r[0, 0] = (m[1, 1] * m[2, 2] - m[1, 2] * m[2, 1]) / det; r[0, 1] = (m[0, 2] * m[2, 1] - m[0, 1] * m[2, 2]) / det; r[0, 2] = (m[0, 1] * m[1, 2] - m[0, 2] * m[1, 1]) / det;
      r[1, 0] = (m[1, 2] * m[2, 0] - m[1, 0] * m[2, 2]) / det; r[1, 1] = (m[0, 0] * m[2, 2] - m[0, 2] * m[2, 0]) / det; r[1, 2] = (m[0, 2] * m[1, 0] - m[0, 0] * m[1, 2]) / det;
      r[2, 0] = (m[1, 0] * m[2, 1] - m[1, 1] * m[2, 0]) / det; r[2, 1] = (m[0, 1] * m[2, 0] - m[0, 0] * m[2, 1]) / det; r[2, 2] = (m[0, 0] * m[1, 1] - m[0, 1] * m[1, 0]) / det;
      return r;
    }

    /// <summary>Projects onto the plane along the direction.</summary>
    public static Transform ProjectAlong(Plane plane, Vector3d direction)
    {
      var n = plane.ZAxis;
      double dn = direction * n;
      if (Math.Abs(dn) <= RhinoMath.ZeroTolerance) return Unset;
      var t = Identity;
      // p' = p - direction * ((p - o) . n) / (direction . n)
      double d = -(plane.Origin.X * n.X + plane.Origin.Y * n.Y + plane.Origin.Z * n.Z);
      double[] dv = { direction.X, direction.Y, direction.Z }, nv = { n.X, n.Y, n.Z };
      for (int r = 0; r < 3; r++)
      {
        for (int c = 0; c < 3; c++) t[r, c] = (r == c ? 1.0 : 0.0) - dv[r] * nv[c] / dn;
        t[r, 3] = -dv[r] * d / dn;
      }
      return t;
    }
    /// <summary>The 16 values, row after row (rowDominant) or column after column.</summary>
    /// <summary>Rigid when the linear part is orthonormal (determinant +1), reversing when -1.</summary>
    public TransformRigidType RigidType
    {
      get
      {
        if (Math.Abs(M30) > RhinoMath.SqrtEpsilon || Math.Abs(M31) > RhinoMath.SqrtEpsilon || Math.Abs(M32) > RhinoMath.SqrtEpsilon || Math.Abs(M33 - 1) > RhinoMath.SqrtEpsilon) return TransformRigidType.NotRigid;
        var x = new Vector3d(M00, M10, M20); var y = new Vector3d(M01, M11, M21); var z = new Vector3d(M02, M12, M22);
        double tol = 1e-9;
        if (Math.Abs(x.Length - 1) > tol || Math.Abs(y.Length - 1) > tol || Math.Abs(z.Length - 1) > tol) return TransformRigidType.NotRigid;
        if (Math.Abs(x * y) > tol || Math.Abs(y * z) > tol || Math.Abs(z * x) > tol) return TransformRigidType.NotRigid;
        return Vector3d.CrossProduct(x, y) * z > 0 ? TransformRigidType.Rigid : TransformRigidType.RigidReversing;
      }
    }
    public double[] ToDoubleArray(bool rowDominant)
    {
      var a = new double[16];
      for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) a[rowDominant ? r * 4 + c : c * 4 + r] = this[r, c];
      return a;
    }
    public static Transform Translation(Vector3d motion)
    {
      var t = Identity;
      t.M03 = motion.X; t.M13 = motion.Y; t.M23 = motion.Z;
      return t;
    }
    public static Transform Translation(double dx, double dy, double dz) { return Translation(new Vector3d(dx, dy, dz)); }

    public static Transform Scale(Point3d anchor, double scaleFactor)
    {
      return Scale(new Plane(anchor, Vector3d.XAxis, Vector3d.YAxis), scaleFactor, scaleFactor, scaleFactor);
    }

    public static Transform Scale(Plane plane, double xScaleFactor, double yScaleFactor, double zScaleFactor)
    {
      var toWorld = PlaneToPlane(Plane.WorldXY, plane);
      var fromWorld = PlaneToPlane(plane, Plane.WorldXY);
      var s = Identity;
      s.M00 = xScaleFactor; s.M11 = yScaleFactor; s.M22 = zScaleFactor;
      return toWorld * s * fromWorld;
    }

    public static Transform Rotation(double angleRadians, Point3d rotationCenter)
    {
      return Rotation(angleRadians, Vector3d.ZAxis, rotationCenter);
    }

    public static Transform Rotation(double angleRadians, Vector3d rotationAxis, Point3d rotationCenter)
    {
      return Rotation(Math.Sin(angleRadians), Math.Cos(angleRadians), rotationAxis, rotationCenter);
    }

    public static Transform Rotation(double sinAngle, double cosAngle, Vector3d rotationAxis, Point3d rotationCenter)
    {
      var a = rotationAxis;
      if (!a.Unitize()) return Identity;
      double s = sinAngle, c = cosAngle, t = 1 - c;
      var r = Identity;
      r.M00 = t * a.X * a.X + c; r.M01 = t * a.X * a.Y - s * a.Z; r.M02 = t * a.X * a.Z + s * a.Y;
      r.M10 = t * a.X * a.Y + s * a.Z; r.M11 = t * a.Y * a.Y + c; r.M12 = t * a.Y * a.Z - s * a.X;
      r.M20 = t * a.X * a.Z - s * a.Y; r.M21 = t * a.Y * a.Z + s * a.X; r.M22 = t * a.Z * a.Z + c;
      var p = rotationCenter;
      r.M03 = p.X - (r.M00 * p.X + r.M01 * p.Y + r.M02 * p.Z);
      r.M13 = p.Y - (r.M10 * p.X + r.M11 * p.Y + r.M12 * p.Z);
      r.M23 = p.Z - (r.M20 * p.X + r.M21 * p.Y + r.M22 * p.Z);
      return r;
    }

    public static Transform Rotation(Vector3d startDirection, Vector3d endDirection, Point3d rotationCenter)
    {
      var a = startDirection; var b = endDirection;
      if (!a.Unitize() || !b.Unitize()) return Identity;
      var axis = Vector3d.CrossProduct(a, b);
      double s = axis.Length, c = a * b;
      if (s < RhinoMath.ZeroTolerance)
      {
        if (c > 0) return Identity;
        axis.PerpendicularTo(a);
        return Rotation(0.0, -1.0, axis, rotationCenter);
      }
      return Rotation(s, c, axis, rotationCenter);
    }

    public static Transform Mirror(Plane mirrorPlane)
    {
      var n = mirrorPlane.ZAxis; n.Unitize();
      var p = mirrorPlane.Origin;
      double d = n.X * p.X + n.Y * p.Y + n.Z * p.Z;
      var t = Identity;
      t.M00 = 1 - 2 * n.X * n.X; t.M01 = -2 * n.X * n.Y; t.M02 = -2 * n.X * n.Z; t.M03 = 2 * d * n.X;
      t.M10 = -2 * n.Y * n.X; t.M11 = 1 - 2 * n.Y * n.Y; t.M12 = -2 * n.Y * n.Z; t.M13 = 2 * d * n.Y;
      t.M20 = -2 * n.Z * n.X; t.M21 = -2 * n.Z * n.Y; t.M22 = 1 - 2 * n.Z * n.Z; t.M23 = 2 * d * n.Z;
      return t;
    }

    public static Transform Mirror(Point3d pointOnMirrorPlane, Vector3d normalToMirrorPlane)
    {
      return Mirror(new Plane(pointOnMirrorPlane, normalToMirrorPlane));
    }

    /// <summary>Maps the frame of plane0 onto the frame of plane1.</summary>
    public static Transform PlaneToPlane(Plane plane0, Plane plane1)
    {
      var x0 = plane0.XAxis; var y0 = plane0.YAxis; var z0 = plane0.ZAxis;
      var x1 = plane1.XAxis; var y1 = plane1.YAxis; var z1 = plane1.ZAxis;
      // F1 * inverse(F0), where F is the frame matrix with axes as columns
      var f0inv = Identity;
      f0inv.M00 = x0.X; f0inv.M01 = x0.Y; f0inv.M02 = x0.Z;
      f0inv.M10 = y0.X; f0inv.M11 = y0.Y; f0inv.M12 = y0.Z;
      f0inv.M20 = z0.X; f0inv.M21 = z0.Y; f0inv.M22 = z0.Z;
      var f1 = Identity;
      f1.M00 = x1.X; f1.M01 = y1.X; f1.M02 = z1.X;
      f1.M10 = x1.Y; f1.M11 = y1.Y; f1.M12 = z1.Y;
      f1.M20 = x1.Z; f1.M21 = y1.Z; f1.M22 = z1.Z;
      return Translation(new Vector3d(plane1.Origin)) * f1 * f0inv * Translation(-new Vector3d(plane0.Origin));
    }

    public static Transform ChangeBasis(Plane plane0, Plane plane1)
    {
      // Coordinates in plane0 to coordinates in plane1: the inverse direction of PlaneToPlane.
      return PlaneToPlane(plane1, plane0);
    }

    public static Transform PlanarProjection(Plane plane)
    {
      var n = plane.ZAxis; n.Unitize();
      var p = plane.Origin;
      double d = n.X * p.X + n.Y * p.Y + n.Z * p.Z;
      var t = Identity;
      t.M00 = 1 - n.X * n.X; t.M01 = -n.X * n.Y; t.M02 = -n.X * n.Z; t.M03 = d * n.X;
      t.M10 = -n.Y * n.X; t.M11 = 1 - n.Y * n.Y; t.M12 = -n.Y * n.Z; t.M13 = d * n.Y;
      t.M20 = -n.Z * n.X; t.M21 = -n.Z * n.Y; t.M22 = 1 - n.Z * n.Z; t.M23 = d * n.Z;
      return t;
    }

    public static Transform Multiply(Transform a, Transform b) { return a * b; }

    public static Transform operator *(Transform a, Transform b)
    {
      var t = new Transform();
      for (int r = 0; r < 4; r++)
        for (int c = 0; c < 4; c++)
        {
          double s = 0;
          for (int k = 0; k < 4; k++) s += a[r, k] * b[k, c];
          t[r, c] = s;
        }
      return t;
    }

    public static Point3d operator *(Transform m, Point3d p)
    {
      double x = m.M00 * p.X + m.M01 * p.Y + m.M02 * p.Z + m.M03;
      double y = m.M10 * p.X + m.M11 * p.Y + m.M12 * p.Z + m.M13;
      double z = m.M20 * p.X + m.M21 * p.Y + m.M22 * p.Z + m.M23;
      double w = m.M30 * p.X + m.M31 * p.Y + m.M32 * p.Z + m.M33;
      if (w != 0 && w != 1) { x /= w; y /= w; z /= w; }
      return new Point3d(x, y, z);
    }

    public static Vector3d operator *(Transform m, Vector3d v)
    {
      return new Vector3d(m.M00 * v.X + m.M01 * v.Y + m.M02 * v.Z, m.M10 * v.X + m.M11 * v.Y + m.M12 * v.Z, m.M20 * v.X + m.M21 * v.Y + m.M22 * v.Z);
    }

    public static bool operator ==(Transform a, Transform b)
    {
      for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) if (a[r, c] != b[r, c]) return false;
      return true;
    }
    public static bool operator !=(Transform a, Transform b) { return !(a == b); }
    public bool Equals(Transform other) { return this == other; }
    public override bool Equals(object obj) { return obj is Transform t && this == t; }
    public override int GetHashCode() { return M00.GetHashCode() ^ M11.GetHashCode() ^ M22.GetHashCode() ^ M03.GetHashCode() ^ M13.GetHashCode() ^ M23.GetHashCode(); }
    public override string ToString()
    {
      var c = System.Globalization.CultureInfo.InvariantCulture;
      return string.Format(c, "R0=({0},{1},{2},{3}), R1=({4},{5},{6},{7}), R2=({8},{9},{10},{11}), R3=({12},{13},{14},{15})",
        M00, M01, M02, M03, M10, M11, M12, M13, M20, M21, M22, M23, M30, M31, M32, M33);
    }
  }
}
