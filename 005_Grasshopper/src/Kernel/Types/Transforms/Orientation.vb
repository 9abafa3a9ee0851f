' Maps geometry from one frame to another by storing a source plane and a target plane and
' building the matrix only when ToMatrix is called. The matrix is built by composing two
' change-of-basis transforms through the world XY plane, with shortcuts when the frames are equal
' or one of them is world XY. Reverse swaps the frames. Write and Read store each plane under
' fixed text keys as its origin, x-axis and y-axis, so the key names in both methods must stay
' identical.
Imports GH_IO.Serialization
Imports Rhino.Geometry
Imports Rhino.Geometry.Transform
Namespace Grasshopper.Kernel.Types.Transforms
  Public Class Orientation
    Implements ITransform

#Region "Members"
    Private m_source As Plane
    Private m_target As Plane
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal source As Plane, ByVal target As Plane)
      m_source = source
      m_target = target
    End Sub
#End Region

#Region "Interface"
    Public Function Duplicate() As ITransform Implements ITransform.Duplicate
      Return New Orientation(m_source, m_target)
    End Function
    ''' <summary>
    ''' Swaps the frames so the new instance maps the target frame back onto the source; the
    ''' properties read the same two fields used by Duplicate.
    ''' </summary>
    Public Function Reverse() As ITransform Implements ITransform.Reverse
      Return New Orientation(TargetFrame, SourceFrame)
    End Function
#End Region

#Region "Properties"
    Property SourceFrame As Plane
      Get
        Return m_source
      End Get
      Set(ByVal value As Plane)
        m_source = value
      End Set
    End Property
    Property TargetFrame As Plane
      Get
        Return m_target
      End Get
      Set(ByVal value As Plane)
        m_target = value
      End Set
    End Property
    Public ReadOnly Property Name As String Implements ITransform.Name
      Get
        Return "Orientation"
      End Get
    End Property
#End Region

#Region "Methods"
    Public Function ToMatrix() As Rhino.Geometry.Transform Implements ITransform.ToMatrix
      ' Identical frames need no remapping, so the identity is returned without computing any
      ' change of basis.
      If m_source = m_target Then Return Rhino.Geometry.Transform.Identity

      ' With world XY as the source, the xt factor below would be a change of basis from world XY
      ' to itself, which is the identity, so only the target half is needed.
      If m_source = Plane.WorldXY Then
        If m_target = Plane.WorldXY Then Return Rhino.Geometry.Transform.Identity
        Return ChangeBasis(m_target, Plane.WorldXY)
      End If

      ' Likewise, a world XY target leaves xtinv as the identity, so only the source half is
      ' returned.
      If m_target = Plane.WorldXY Then
        Return ChangeBasis(Plane.WorldXY, m_source)
      End If

      ' General case: xt is built from world XY and the source frame, and xtinv from the target
      ' frame and world XY.
      Dim xt As Rhino.Geometry.Transform = ChangeBasis(Plane.WorldXY, m_source)
      Dim xtinv As Rhino.Geometry.Transform = ChangeBasis(m_target, Plane.WorldXY)

      ' Transform products apply the right operand first, so xt acts before xtinv; swapping the
      ' operands gives a different matrix.
      Return xtinv * xt
    End Function
    Public Overrides Function ToString() As String Implements ITransform.ToString
      Return Me.Name
    End Function
#End Region

#Region "IO"
    ''' <summary>
    ''' Only the origin and two in-plane axes are written, nine doubles per plane; the z-axis is not
    ''' stored.
    ''' </summary>
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements ITransform.Write
      writer.SetDouble("source.origin.x", m_source.OriginX)
      writer.SetDouble("source.origin.y", m_source.OriginY)
      writer.SetDouble("source.origin.z", m_source.OriginZ)
      writer.SetDouble("source.xaxis.x", m_source.XAxis.X)
      writer.SetDouble("source.xaxis.y", m_source.XAxis.Y)
      writer.SetDouble("source.xaxis.z", m_source.XAxis.Z)
      writer.SetDouble("source.yaxis.x", m_source.YAxis.X)
      writer.SetDouble("source.yaxis.y", m_source.YAxis.Y)
      writer.SetDouble("source.yaxis.z", m_source.YAxis.Z)

      writer.SetDouble("target.origin.x", m_target.OriginX)
      writer.SetDouble("target.origin.y", m_target.OriginY)
      writer.SetDouble("target.origin.z", m_target.OriginZ)
      writer.SetDouble("target.xaxis.x", m_target.XAxis.X)
      writer.SetDouble("target.xaxis.y", m_target.XAxis.Y)
      writer.SetDouble("target.xaxis.z", m_target.XAxis.Z)
      writer.SetDouble("target.yaxis.x", m_target.YAxis.X)
      writer.SetDouble("target.yaxis.y", m_target.YAxis.Y)
      writer.SetDouble("target.yaxis.z", m_target.YAxis.Z)

      Return True
    End Function
    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements ITransform.Read
      Dim pt As Point3d
      Dim vx As Vector3d
      Dim vy As Vector3d

      ' Each plane is rebuilt from its saved origin and axes, and the Plane constructor derives
      ' the z-axis from those two axes.
      pt = New Point3d(reader.GetDouble("source.origin.x"), reader.GetDouble("source.origin.y"), reader.GetDouble("source.origin.z"))
      vx = New Vector3d(reader.GetDouble("source.xaxis.x"), reader.GetDouble("source.xaxis.y"), reader.GetDouble("source.xaxis.z"))
      vy = New Vector3d(reader.GetDouble("source.yaxis.x"), reader.GetDouble("source.yaxis.y"), reader.GetDouble("source.yaxis.z"))
      m_source = New Plane(pt, vx, vy)

      pt = New Point3d(reader.GetDouble("target.origin.x"), reader.GetDouble("target.origin.y"), reader.GetDouble("target.origin.z"))
      vx = New Vector3d(reader.GetDouble("target.xaxis.x"), reader.GetDouble("target.xaxis.y"), reader.GetDouble("target.xaxis.z"))
      vy = New Vector3d(reader.GetDouble("target.yaxis.x"), reader.GetDouble("target.yaxis.y"), reader.GetDouble("target.yaxis.z"))
      m_target = New Plane(pt, vx, vy)

      Return True
    End Function
#End Region

  End Class
End Namespace
