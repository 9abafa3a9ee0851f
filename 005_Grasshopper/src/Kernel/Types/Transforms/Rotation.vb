' Four ITransform types describe a transformation by its parameters rather than only by a matrix:
' a rotation about an axis through a centre, any 4x4 matrix, a scaling along the axes of a plane
' frame with one factor per axis, and the identity. Each one can copy itself, build the inverse
' operation as a new object through Reverse, turn itself into a Rhino Transform through ToMatrix,
' and give a short label for display. Write and Read store and restore the parameters as named
' doubles.
Imports System
Imports Rhino.Geometry
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types.Transforms
  ''' <summary>
  ''' Stores a rotation as a centre, an axis and an angle in radians. The matrix is built only when
  ''' ToMatrix asks for it, so the three parts can be set independently through the properties.
  ''' </summary>
  Public Class Rotation
    Implements ITransform

    ''' <summary>
    ''' Rotation center
    ''' </summary>
    Private m_center As Point3d
    ''' <summary>
    ''' Rotation axis
    ''' </summary>
    Private m_axis As Rhino.Geometry.Vector3d
    ''' <summary>
    ''' Rotation angle
    ''' </summary>
    Private m_angle As Double

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The axis is kept as given and is not unitized; ToMatrix passes it on unchanged.
    ''' </summary>
    Public Sub New(ByVal center As Point3d, ByVal axis As Vector3d, ByVal angle As Double)
      m_center = center
      m_axis = axis
      m_angle = angle
    End Sub

    ''' <summary>
    ''' Derives the rotation that turns dir0 towards dir1 about their common normal. Example: dir0 =
    ''' +X and dir1 = +Y give the axis +Z and an angle of π/2.
    ''' </summary>
    Public Sub New(ByVal center As Point3d, ByVal dir0 As Vector3d, ByVal dir1 As Vector3d)
      m_center = center
      m_axis = Rhino.Geometry.Vector3d.CrossProduct(dir0, dir1)
      ' Parallel, opposite or zero directions give a cross product with no length, so Unitize
      ' fails. The rotation then falls back to a zero axis and a zero angle, which ToMatrix turns
      ' into the identity.
      If (Not m_axis.IsValid) OrElse (Not m_axis.Unitize()) Then
        m_axis = Rhino.Geometry.Vector3d.Zero
        m_angle = 0.0
        Return
      End If

      ' The plane normal is the cross product of the two directions, so the projected pair turns
      ' counterclockwise about it and the result is the direct angle, between 0 and π.
      m_angle = Angle_2D(dir0, dir1, New Rhino.Geometry.Plane(m_center, m_axis))
    End Sub

    ''' <summary>
    ''' Measures the counterclockwise angle from v0 to v1 as seen from the plane normal, in [0, 2π).
    ''' Each vector is first projected into the plane by moving its tip from the origin to the
    ''' closest plane point. A vector perpendicular to the plane projects to zero length, and the
    ''' result is then NaN.
    ''' </summary>
    Private Shared Function Angle_2D(ByVal v0 As Vector3d, ByVal v1 As Vector3d, ByVal plane As Rhino.Geometry.Plane) As Double
         Dim p0 As Rhino.Geometry.Point3d = plane.Origin + v0
         Dim p1 As Rhino.Geometry.Point3d = plane.Origin + v1
         p0 = plane.ClosestPoint(p0)
         p1 = plane.ClosestPoint(p1)

      Dim vv0 As Rhino.Geometry.Vector3d = p0 - plane.Origin
      Dim vv1 As Rhino.Geometry.Vector3d = p1 - plane.Origin
      If Not vv0.Unitize Then Return Double.NaN
      If Not vv1.Unitize Then Return Double.NaN

         ' Rounding can push the dot product of two unit vectors just outside [-1, 1], which would
         ' make Acos return NaN; clamping keeps it in range. Acos alone only yields 0 to π and
         ' carries no turning sense.
         Dim angle As Double = Math.Acos(Math.Max(Math.Min(vv0 * vv1, 1.0), -1.0))
      ' Only a result that is practically exactly 0 or π skips the sense test, because for those
      ' two the cross product has no usable direction.
      If Math.Abs(angle) < 1.0E-32 Then
        Return 0.0
      ElseIf Math.Abs(angle - Math.PI) < 1.0E-32 Then
        Return Math.PI
      Else
        Dim cp As Rhino.Geometry.Vector3d = Vector3d.CrossProduct(vv0, vv1)
        ' IsParallelTo gives 1 when the cross product points along the plane normal, which is a
        ' counterclockwise turn. Any other result takes the reflex angle. Example: v0 = +Y and v1
        ' = +X with a +Z normal give acos 0 = π/2 and a cross product along -Z, so the result is
        ' 2π − π/2 = 3π/2.
        Dim parallel As Integer = plane.ZAxis.IsParallelTo(cp)
        If parallel = 1 Then
              Return angle
        Else
              Return Rhino.RhinoMath.TwoPI - angle
        End If
      End If
    End Function

    Public Function Duplicate() As ITransform Implements ITransform.Duplicate
      Return New Rotation(m_center, m_axis, m_angle)
    End Function

    ''' <summary>
    ''' Keeps the same centre and axis and negates the angle, which turns geometry back by the same
    ''' amount.
    ''' </summary>
    Public Function Reverse() As ITransform Implements ITransform.Reverse
      Return New Rotation(Me.RotationCenter, Me.RotationAxis, -Me.RotationAngle)
    End Function

    Public Property RotationCenter() As Point3d
      Get
        Return m_center
      End Get
      Set(ByVal value As Point3d)
        m_center = value
      End Set
    End Property

    Public Property RotationAxis() As Vector3d
      Get
        Return m_axis
      End Get
      Set(ByVal value As Vector3d)
        m_axis = value
      End Set
    End Property

    Public Property RotationAngle() As Double
      Get
        Return m_angle
      End Get
      Set(ByVal value As Double)
        m_angle = value
      End Set
    End Property

    Public ReadOnly Property Name() As String Implements ITransform.Name
      Get
        Return "Rotation"
      End Get
    End Property

    Public Function ToMatrix() As Rhino.Geometry.Transform Implements ITransform.ToMatrix
      ' A zero angle returns the identity at once. This also covers the zero axis that the
      ' direction constructor can leave behind.
      If m_angle = 0 Then Return Rhino.Geometry.Transform.Identity
      Return Rhino.Geometry.Transform.Rotation(m_angle, m_axis, m_center)
    End Function

    Public Overrides Function ToString() As String Implements ITransform.ToString
      Dim comment As String = String.Empty
      ' Labels the axis when it lies within 0.1 degree of a world axis, in either direction; any
      ' other axis gets no label. Example: axis (0, 0, -1) with angle π/2 gives "Rotate (90.0°)
      ' about -Z".
      If m_axis.IsParallelTo(Rhino.Geometry.Vector3d.XAxis, Rhino.RhinoMath.ToRadians(0.1)) = 1 Then
        comment = " about +X"
      ElseIf m_axis.IsParallelTo(Rhino.Geometry.Vector3d.XAxis, Rhino.RhinoMath.ToRadians(0.1)) = -1 Then
        comment = " about -X"
      ElseIf m_axis.IsParallelTo(Rhino.Geometry.Vector3d.YAxis, Rhino.RhinoMath.ToRadians(0.1)) = 1 Then
        comment = " about +Y"
      ElseIf m_axis.IsParallelTo(Rhino.Geometry.Vector3d.YAxis, Rhino.RhinoMath.ToRadians(0.1)) = -1 Then
        comment = " about -Y"
      ElseIf m_axis.IsParallelTo(Rhino.Geometry.Vector3d.ZAxis, Rhino.RhinoMath.ToRadians(0.1)) = 1 Then
        comment = " about +Z"
      ElseIf m_axis.IsParallelTo(Rhino.Geometry.Vector3d.ZAxis, Rhino.RhinoMath.ToRadians(0.1)) = -1 Then
        comment = " about -Z"
      Else
        comment = String.Empty
      End If
      Return String.Format("Rotate ({0:0.0#}°){1}", Rhino.RhinoMath.ToDegrees(m_angle), comment)
    End Function

    ''' <summary>
    ''' Writes the centre, axis and angle as seven named doubles; Read fetches the same seven keys.
    ''' </summary>
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements ITransform.Write
      writer.SetDouble("cx", m_center.X)
      writer.SetDouble("cy", m_center.Y)
      writer.SetDouble("cz", m_center.Z)
      writer.SetDouble("ax", m_axis.X)
      writer.SetDouble("ay", m_axis.Y)
      writer.SetDouble("az", m_axis.Z)
      writer.SetDouble("angle", m_angle)
      Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements ITransform.Read
      m_center = New Point3d(reader.GetDouble("cx"), reader.GetDouble("cy"), reader.GetDouble("cz"))
      ' The axis is restored exactly as written, without unitizing.
      m_axis = New Rhino.Geometry.Vector3d(reader.GetDouble("ax"), reader.GetDouble("ay"), reader.GetDouble("az"))
      m_angle = reader.GetDouble("angle")
      Return True
    End Function

  End Class
  ''' <summary>
  ''' Wraps any 4x4 matrix as it is; ToMatrix hands the stored matrix back unchanged.
  ''' </summary>
  Public Class Generic
    Implements ITransform

    Private m_transform As Rhino.Geometry.Transform

    Public Sub New()
    End Sub

    Public Sub New(ByVal transform As Rhino.Geometry.Transform)
      m_transform = transform
    End Sub

    Public Function Duplicate() As ITransform Implements ITransform.Duplicate
      Return New Generic(m_transform)
    End Function

    Public Function Reverse() As ITransform Implements ITransform.Reverse
      Dim inverse As Rhino.Geometry.Transform

      ' A singular matrix, such as one that flattens geometry onto a plane, has no inverse.
      ' Reverse then returns the identity, so applying the transform and then its reverse does not
      ' restore the original.
      If Not m_transform.TryGetInverse(inverse) Then
        Return New Generic(Rhino.Geometry.Transform.Identity)
      End If

      Return New Generic(inverse)
    End Function

    Public Property Transform() As Rhino.Geometry.Transform
      Get
        Return m_transform
      End Get
      Set(ByVal value As Rhino.Geometry.Transform)
        m_transform = value
      End Set
    End Property

    Public ReadOnly Property Name() As String Implements ITransform.Name
      Get
        Return "Generic"
      End Get
    End Property

    Public Function ToMatrix() As Rhino.Geometry.Transform Implements ITransform.ToMatrix
      Return m_transform
    End Function

    Public Overrides Function ToString() As String Implements ITransform.ToString
      Return Name
    End Function

    ''' <summary>
    ''' All sixteen entries are written under keys of the form mRC, where R is the row and C the
    ''' column.
    ''' </summary>
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements ITransform.Write
      writer.SetDouble("m00", m_transform.M00)
      writer.SetDouble("m01", m_transform.M01)
      writer.SetDouble("m02", m_transform.M02)
      writer.SetDouble("m03", m_transform.M03)
      writer.SetDouble("m10", m_transform.M10)
      writer.SetDouble("m11", m_transform.M11)
      writer.SetDouble("m12", m_transform.M12)
      writer.SetDouble("m13", m_transform.M13)
      writer.SetDouble("m20", m_transform.M20)
      writer.SetDouble("m21", m_transform.M21)
      writer.SetDouble("m22", m_transform.M22)
      writer.SetDouble("m23", m_transform.M23)
      writer.SetDouble("m30", m_transform.M30)
      writer.SetDouble("m31", m_transform.M31)
      writer.SetDouble("m32", m_transform.M32)
      writer.SetDouble("m33", m_transform.M33)
      Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements ITransform.Read
      m_transform.M00 = reader.GetDouble("m00")
      m_transform.M01 = reader.GetDouble("m01")
      m_transform.M02 = reader.GetDouble("m02")
      m_transform.M03 = reader.GetDouble("m03")
      m_transform.M10 = reader.GetDouble("m10")
      m_transform.M11 = reader.GetDouble("m11")
      m_transform.M12 = reader.GetDouble("m12")
      m_transform.M13 = reader.GetDouble("m13")
      m_transform.M20 = reader.GetDouble("m20")
      m_transform.M21 = reader.GetDouble("m21")
      m_transform.M22 = reader.GetDouble("m22")
      m_transform.M23 = reader.GetDouble("m23")
      m_transform.M30 = reader.GetDouble("m30")
      m_transform.M31 = reader.GetDouble("m31")
      m_transform.M32 = reader.GetDouble("m32")
      m_transform.M33 = reader.GetDouble("m33")
      Return True
    End Function

  End Class
  ''' <summary>
  ''' Scales by separate factors along the X, Y and Z axes of a frame plane, about the frame's
  ''' origin.
  ''' </summary>
  Public Class Scale
    Implements ITransform

    Private m_frame As Rhino.Geometry.Plane
    Private m_x As Double
    Private m_y As Double
    Private m_z As Double

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Gives uniform scaling about a point, with the frame aligned to the world X and Y axes.
    ''' </summary>
    Public Sub New(ByVal point As Point3d, ByVal scale As Double)
      Me.New(New Rhino.Geometry.Plane(point, Rhino.Geometry.Vector3d.XAxis, Rhino.Geometry.Vector3d.YAxis), scale, scale, scale)
    End Sub

    Public Sub New(ByVal frame As Rhino.Geometry.Plane, ByVal scale As Double)
      Me.New(frame, scale, scale, scale)
    End Sub

    Public Sub New(ByVal frame As Rhino.Geometry.Plane, ByVal xscale As Double, ByVal yscale As Double, ByVal zscale As Double)
      m_frame = frame
      m_x = xscale
      m_y = yscale
      m_z = zscale
    End Sub

    Public Function Duplicate() As ITransform Implements ITransform.Duplicate
      Return New Scale(m_frame, m_x, m_y, m_z)
    End Function

    Public Function Reverse() As ITransform Implements ITransform.Reverse
      ' Each factor is replaced by its reciprocal. A zero factor cannot be undone, so it becomes 1
      ' and the result stays finite. Example: factors (2, 0, 4) reverse to (0.5, 1, 0.25).
      Dim ix As Double = If(m_x = 0, 1.0, 1.0 / m_x)
      Dim iy As Double = If(m_y = 0, 1.0, 1.0 / m_y)
      Dim iz As Double = If(m_z = 0, 1.0, 1.0 / m_z)
      Return New Scale(ScalingFrame, ix, iy, iz)
    End Function

    Public Property ScalingFrame() As Rhino.Geometry.Plane
      Get
        Return m_frame
      End Get
      Set(ByVal value As Rhino.Geometry.Plane)
        m_frame = value
      End Set
    End Property

    Public Property ScaleXFactor() As Double
      Get
        Return m_x
      End Get
      Set(ByVal value As Double)
        m_x = value
      End Set
    End Property

    Public Property ScaleYFactor() As Double
      Get
        Return m_y
      End Get
      Set(ByVal value As Double)
        m_y = value
      End Set
    End Property

    Public Property ScaleZFactor() As Double
      Get
        Return m_z
      End Get
      Set(ByVal value As Double)
        m_z = value
      End Set
    End Property

    Public ReadOnly Property Name() As String Implements ITransform.Name
      Get
        Return "Scale"
      End Get
    End Property

    Public Function ToMatrix() As Rhino.Geometry.Transform Implements ITransform.ToMatrix
      ' When all three factors are exactly 1, the identity is returned without consulting the
      ' frame.
      If m_x = 1 AndAlso m_y = 1 AndAlso m_z = 1 Then Return Rhino.Geometry.Transform.Identity
      Return Rhino.Geometry.Transform.Scale(m_frame, m_x, m_y, m_z)
    End Function

    ''' <summary>
    ''' Picks the most specific label: uniform first, then two equal factors with the third at 1,
    ''' then a single factor other than 1, and otherwise all three factors. Factors print with at
    ''' most one decimal. Example: (2, 2, 1) gives "Scale2D XY(2)", (1, 1, 5) gives "Scale1D Z(5)",
    ''' and (2, 3, 4) gives "ScaleNU (2,3,4)".
    ''' </summary>
    Public Overrides Function ToString() As String Implements ITransform.ToString
      If m_x = m_y AndAlso m_x = m_z Then
        Return String.Format("Scale ({0:0.#})", m_x)
      Else
        If m_x = m_y AndAlso m_z = 1.0 Then
          Return String.Format("Scale2D XY({0:0.#})", m_x)
        End If
        If m_x = m_z AndAlso m_y = 1.0 Then
          Return String.Format("Scale2D XZ({0:0.#})", m_x)
        End If
        If m_y = m_z AndAlso m_x = 1.0 Then
          Return String.Format("Scale2D YZ({0:0.#})", m_z)
        End If

        If m_x <> 1.0 AndAlso m_y = 1.0 AndAlso m_z = 1.0 Then
          Return String.Format("Scale1D X({0:0.#})", m_x)
        End If
        If m_x = 1.0 AndAlso m_y <> 1.0 AndAlso m_z = 1.0 Then
          Return String.Format("Scale1D Y({0:0.#})", m_y)
        End If
        If m_x = 1.0 AndAlso m_y = 1.0 AndAlso m_z <> 1.0 Then
          Return String.Format("Scale1D Z({0:0.#})", m_z)
        End If

        Return String.Format("ScaleNU ({0:0.#},{1:0.#},{2:0.#})", m_x, m_y, m_z)
      End If
    End Function

    ''' <summary>
    ''' The frame is stored as its origin and two axes. The normal is not written, and Read rebuilds
    ''' the plane from the two axes.
    ''' </summary>
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements ITransform.Write
      writer.SetDouble("frame.origin.x", m_frame.OriginX)
      writer.SetDouble("frame.origin.y", m_frame.OriginY)
      writer.SetDouble("frame.origin.z", m_frame.OriginZ)
      writer.SetDouble("frame.xaxis.x", m_frame.XAxis.X)
      writer.SetDouble("frame.xaxis.y", m_frame.XAxis.Y)
      writer.SetDouble("frame.xaxis.z", m_frame.XAxis.Z)
      writer.SetDouble("frame.yaxis.x", m_frame.YAxis.X)
      writer.SetDouble("frame.yaxis.y", m_frame.YAxis.Y)
      writer.SetDouble("frame.yaxis.z", m_frame.YAxis.Z)
      writer.SetDouble("x", m_x)
      writer.SetDouble("y", m_y)
      writer.SetDouble("z", m_z)
      Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements ITransform.Read
      Dim org As New Point3d(reader.GetDouble("frame.origin.x"), reader.GetDouble("frame.origin.y"), reader.GetDouble("frame.origin.z"))
      Dim xax As New Rhino.Geometry.Vector3d(reader.GetDouble("frame.xaxis.x"), reader.GetDouble("frame.xaxis.y"), reader.GetDouble("frame.xaxis.z"))
      Dim yax As New Rhino.Geometry.Vector3d(reader.GetDouble("frame.yaxis.x"), reader.GetDouble("frame.yaxis.y"), reader.GetDouble("frame.yaxis.z"))
      m_frame = New Rhino.Geometry.Plane(org, xax, yax)
      m_x = reader.GetDouble("x")
      m_y = reader.GetDouble("y")
      m_z = reader.GetDouble("z")
      Return True
    End Function

  End Class
  ''' <summary>
  ''' Stands for no change: nothing is stored, its reverse is again the identity, and its matrix is
  ''' the identity.
  ''' </summary>
  Public Class Identity
    Implements ITransform

    Public Sub New()
    End Sub

    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements ITransform.Write
      Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements ITransform.Read
      Return True
    End Function

    Public Function Duplicate() As ITransform Implements ITransform.Duplicate
      Return New Identity()
    End Function

    Public ReadOnly Property Name() As String Implements ITransform.Name
      Get
        Return "Identity"
      End Get
    End Property

    Public Overrides Function ToString() As String Implements ITransform.ToString
      Return "Identity"
    End Function

    Public Function Reverse() As ITransform Implements ITransform.Reverse
      Return New Identity()
    End Function

    Public Function ToMatrix() As Rhino.Geometry.Transform Implements ITransform.ToMatrix
      Return Rhino.Geometry.Transform.Identity
    End Function
  End Class
End Namespace
