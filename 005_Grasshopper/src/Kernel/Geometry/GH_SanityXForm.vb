Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Geometry
  ''' <summary>
  ''' Holds a pair of forward and backward transforms that move a bounding box near the origin and
  ''' rescale it. One instance should serve both directions, because CreateSanityXForms overwrites
  ''' every field.
  ''' </summary>
  Public Class GH_SanityXForm

#Region " Members "

#Region " TRANSLATION XFORM "
    '-----------------------------------------------------
    'Translate far away things back towards the origin
    'This is done in order to push things back inside the
    'validity area for various (bounding-box based) math.
    '-----------------------------------------------------

    ''' <summary>
    ''' The forward translation (original -> sane) 
    ''' </summary>
    Private m_trans_0 As Vector3d = Vector3d.Unset

    ''' <summary>
    ''' The backward translation (sane -> original) 
    ''' </summary>
    Private m_trans_1 As Vector3d = Vector3d.Unset
#End Region

#Region " SCALING XFORM "
    '------------------------------------------------------
    'Scale tiny things up to a reasonable size. This is done
    'in order to eliminate floating point error inaccuracies
    'at nearly zero magnitude vectors or coordinates.
    '------------------------------------------------------

    ''' <summary>
    ''' The forward scaling (original -> sane) 
    ''' </summary>
    Private m_scale_0 As Transform = Transform.Unset

    ''' <summary>
    ''' The backward scaling (sane -> original) 
    ''' </summary>
    Private m_scale_1 As Transform = Transform.Unset
#End Region

#End Region

#Region "Methods"

    ''' <summary>
    ''' Initializes a new sanity Transform.
    ''' </summary>
    Public Function CreateSanityXForms(ByVal box As BoundingBox) As Boolean

      ' Reset
      m_trans_0 = Vector3d.Unset
      ' Both translations and both scalings are reset first, so a box that needs no change leaves
      ' them Unset, and every MakeSane and MakeInsane call skips that step.
      m_trans_1 = Vector3d.Unset

      ' Far away translation
      Dim p As Point3d = New Point3d()
      Dim c As Point3d = box.Center
      ' p is the origin. Example: a center at (20000,0,0) is 20000 away, so the forward vector is
      ' (-20000,0,0) and the backward vector is (20000,0,0).
      If p.DistanceTo(c) > 10000.0 Then
        m_trans_0 = New Vector3d(c)
        m_trans_1 = New Vector3d(c)
        ' Only the forward vector is negated, which makes the backward translation its exact
        ' inverse.
        m_trans_0.Reverse()
      End If

      ' Reset
      m_scale_0 = Transform.Unset
      m_scale_1 = Transform.Unset

      ' Tiny and huge scaling
      Dim diam As Double = box.Max.DistanceTo(box.Min)
      ' The scale factors bring the box diagonal to 100. Example: a diagonal of 0.001 gives
      ' UpScale 100000 and DownScale 0.00001, and a diagonal of 50000 gives UpScale 0.002.
      If (diam < 0.01 OrElse diam > 10000.0) Then
        Dim UpScale As Double = 100.0 / diam
        Dim DownScale As Double = diam / 100.0
        m_scale_0 = Transform.Scale(Point3d.Origin, UpScale)
        m_scale_1 = Transform.Scale(Point3d.Origin, DownScale)
      End If

      ' Anything to do at all?
      If (m_trans_0.IsValid) Then Return True
      ' Returns True when at least one transform is set; False means the box is already within
      ' range.
      If (m_scale_0.IsValid) Then Return True
      Return False

    End Function


#Region "MakeSane & MakeInsane methods"
    Public Sub MakeSane(ByVal geometry As GeometryBase)
      ' Translate before scaling: scaling about the origin then works on geometry already centered
      ' there, instead of pushing far-away geometry further out.
      If (m_trans_0.IsValid) Then
        geometry.Translate(m_trans_0)
      End If
      If (m_scale_0.IsValid) Then
        geometry.Transform(m_scale_0)
      End If
    End Sub

    ''' <summary>
    ''' Undoes MakeSane in reverse order: scale back about the origin first, then translate back.
    ''' </summary>
    Public Sub MakeInsane(ByVal geometry As GeometryBase)
      If (m_scale_1.IsValid) Then
        geometry.Transform(m_scale_1)
      End If
      If (m_trans_1.IsValid) Then
        geometry.Translate(m_trans_1)
      End If
    End Sub

    Public Sub MakeSane(ByRef geometry As Types.IGH_GeometricGoo)
      If (m_trans_0.IsValid) Then
        geometry = geometry.Transform(Transform.Translation(m_trans_0))
      End If
      If (m_scale_0.IsValid) Then
        geometry = geometry.Transform(m_scale_0)
      End If
    End Sub

    Public Sub MakeInsane(ByRef geometry As Types.IGH_GeometricGoo)
      If (m_scale_1.IsValid) Then
        geometry = geometry.Transform(m_scale_1)
      End If
      If (m_trans_1.IsValid) Then
        geometry = geometry.Transform(Transform.Translation(m_trans_1))
      End If
    End Sub

    Public Sub MakeSane(ByRef geometry As Point3d)
      If (m_trans_0.IsValid) Then
        geometry.Transform(Transform.Translation(m_trans_0))
      End If
      If (m_scale_0.IsValid) Then
        geometry.Transform(m_scale_0)
      End If
    End Sub

    Public Sub MakeInsane(ByRef geometry As Point3d)
      If (m_scale_1.IsValid) Then
        geometry.Transform(m_scale_1)
      End If
      If (m_trans_1.IsValid) Then
        geometry.Transform(Transform.Translation(m_trans_1))
      End If
    End Sub

    Public Sub MakeSane(ByRef geometry As Rhino.Geometry.Plane)
      If (m_trans_0.IsValid) Then
        geometry.Translate(m_trans_0)
      End If
      If (m_scale_0.IsValid) Then
        geometry.Transform(m_scale_0)
      End If
    End Sub

    Public Sub MakeInsane(ByRef geometry As Rhino.Geometry.Plane)
      If (m_scale_1.IsValid) Then
        geometry.Transform(m_scale_1)
      End If
      If (m_trans_1.IsValid) Then
        geometry.Translate(m_trans_1)
      End If
    End Sub

#End Region

#End Region

  End Class
End Namespace
