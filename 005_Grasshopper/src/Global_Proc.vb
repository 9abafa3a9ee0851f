Imports System
Imports System.ComponentModel

Imports GH_IO.Types
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Runtime.InteropServices

Namespace Grasshopper
Public Module Global_Proc
  Friend Sub RaiseSafe(ByVal handler As [Delegate], ByVal ParamArray args() As Object)
    If handler IsNot Nothing Then
      Rhino.Runtime.HostUtils.SafeInvoke(handler, args)
    End If
  End Sub

  Public Function UiAdjust(ByVal value As Integer) As Integer
    ' Convert.ToInt32 rounds halves to the nearest even number. At scale 1.5, 5 gives 8 but 3
    ' gives 4.
    Return Convert.ToInt32(value * GH_GraphicsUtil.UiScale)
  End Function

  Public Function UiAdjust(ByVal value As Single) As Single
    Return value * GH_GraphicsUtil.UiScale
  End Function

  <Obsolete("This property is obsolete. It has been replaced by the Version property in the Versioning class")> _
  Public ReadOnly Property Version() As GH_Version
    Get
      Return Versioning.Version
    End Get
  End Property

  <Obsolete("This property is obsolete. It has been replaced by the Settings property in the Instances class")> _
  Public ReadOnly Property Settings() As GH_SettingsServer
    Get
      Return Instances.Settings
    End Get
  End Property
End Module
End Namespace

Namespace Grasshopper.Getters
Public Module GH_VectorGetter
  Friend Class VectorGetter
      Inherits Rhino.Input.Custom.GetPoint

    ''' <summary>
    ''' Creates a new vector getter.
    ''' </summary>
    ''' <param name="prompt">The command prompt.</param>
    ''' <param name="base_plane">
    ''' The base plane to constrain the input upon.
    ''' This can be Plane.Unset if no constrain is required.
    ''' </param>
    ''' <param name="base_point">
    ''' The initial start point for the vector's base.
    ''' This can be default(Point3d) if no initial base point is known.
    ''' </param>
    Public Sub New(ByVal prompt As String, ByVal base_plane As Rhino.Geometry.Plane, ByVal base_point As Rhino.Geometry.Point3d)
      MyBase.New()

      Me.SetCommandPrompt(prompt)
      ' Pressing Enter returns GetResult.Nothing, which GetVectors treats as "done".
      Me.AcceptNothing(True)

      If base_plane.IsValid Then
        Me.Constrain(base_plane, False)
      End If

      ' An invalid base point falls back to the world origin.
      If base_point.IsValid Then
        Me.m_base = base_point
      Else
        Me.m_base = Rhino.Geometry.Point3d.Origin
      End If
      Me.SetBasePoint(Me.m_base, True)

      Me.AddOption("StartPoint")
      Me.AddOption("Unit_X")
      Me.AddOption("Unit_Y")
      Me.AddOption("Unit_Z")

      AddHandler Me.MouseMove, AddressOf Me.LocalMouseMove
      AddHandler Me.DynamicDraw, AddressOf Me.LocalDynamicDraw
    End Sub

    ''' <summary>
    ''' Handles Me.MouseMove to create a preview line.
    ''' </summary>
    Private Sub LocalMouseMove(ByVal sender As Object, ByVal e As Rhino.Input.Custom.GetPointMouseEventArgs)
      ' Runs on every mouse move, so m_line always ends at the latest cursor position.
      Me.m_line = New Rhino.Geometry.Line(Me.m_base, e.Point)
    End Sub

    ''' <summary>
    ''' Handles Me.DynamicDraw to draw the preview geometry.
    ''' </summary>
    Private Sub LocalDynamicDraw(ByVal sender As Object, ByVal e As Rhino.Input.Custom.GetPointDrawEventArgs)
      Dim style As Rhino.Display.PointStyle = Grasshopper.CentralSettings.PreviewPointStyle
      Dim size As Integer = Grasshopper.CentralSettings.PreviewPointRadius

      Dim base_color As System.Drawing.Color = System.Drawing.Color.DarkBlue
      e.Display.DrawPoint(Me.m_base, style, size, base_color)

      ' Before the first mouse move, m_line is a zero-length default line and is not valid, so
      ' only the base point is drawn.
      If Me.m_line.IsValid Then
        e.Display.DrawArrow(Me.m_line, System.Drawing.Color.DarkBlue)
      End If
    End Sub

    Friend m_base As Rhino.Geometry.Point3d
    Friend m_line As Rhino.Geometry.Line
  End Class

  ''' <summary>
  ''' Promts the user to input a single vector and prevents 
  ''' anything other than a Vector to be returned by the Grasshopper getter.
  ''' </summary>
  ''' <returns>
  ''' A new GH_Vector value on success. 
  ''' Or null if the user cancelled the input or an error occured.
  ''' </returns>
  Public Function GetVector() As GH_Vector
    Dim vector_gh As GH_Vector
    Dim base_point As New Rhino.Geometry.Point3d(0, 0, 0)

    Dim flag As Boolean = True

    While flag
      ' A new getter is built on each pass so that a changed base_point takes effect.
      Dim vgetter As New VectorGetter("End point of vector", Rhino.Geometry.Plane.Unset, base_point)
      Dim rc As Rhino.Input.GetResult = vgetter.Get()

      If rc = Rhino.Input.GetResult.Option Then

        Select Case vgetter.Option().EnglishName
          Case "StartPoint"
            ' base_point is updated in place. On cancel it stays unchanged, and the loop asks
            ' again either way.
            Rhino.Input.RhinoGet.GetPoint("Vector start point", True, base_point)
          Case "Unit_X"
            vector_gh = New GH_Vector(New Rhino.Geometry.Vector3d(1, 0, 0))
            flag = False
          Case "Unit_Y"
            vector_gh = New GH_Vector(New Rhino.Geometry.Vector3d(0, 1, 0))
            flag = False
          Case "Unit_Z"
            vector_gh = New GH_Vector(New Rhino.Geometry.Vector3d(0, 0, 1))
            flag = False
        End Select

      Else
        If rc = Rhino.Input.GetResult.Point Then
          ' The vector runs from the base point to the picked point.
          vector_gh = New GH_Vector(vgetter.Point() - vgetter.m_base)
        Else
          ' Cancel and any other result return Nothing.
          vector_gh = Nothing
        End If

        flag = False
      End If

    End While

    Return vector_gh
  End Function


  ''' <summary>
  ''' Prompts the user to input a series of vectors and prevents anything other than
  ''' vectors to be accepted by the grasshopper getter.
  ''' </summary>
  Public Function GetVectors() As List(Of GH_Vector)
    Dim preview_util As GH_PreviewUtil = New GH_PreviewUtil(True)
    Try
      Dim base_point As New Rhino.Geometry.Point3d(0, 0, 0)
      Dim list_of_vecs As New List(Of GH_Vector)

      While True

        Dim vgetter As New VectorGetter("End point of vector", Rhino.Geometry.Plane.Unset, base_point)
        Dim rc As Rhino.Input.GetResult = vgetter.Get()

        If rc = Rhino.Input.GetResult.Point Then
          list_of_vecs.Add(New GH_Vector(vgetter.Point() - vgetter.m_base))
          preview_util.AddVector(New Rhino.Geometry.Line(vgetter.m_base, vgetter.Point()))
          preview_util.Redraw()

        ElseIf rc = Rhino.Input.GetResult.Option Then

          Select Case vgetter.Option().EnglishName
            Case "StartPoint"
              Rhino.Input.RhinoGet.GetPoint("Vector start point", True, base_point)
            Case "Unit_X"
              list_of_vecs.Add(New GH_Vector(New Rhino.Geometry.Vector3d(1, 0, 0)))
              ' The preview line starts at base_point and has length 1 along the chosen axis.
              preview_util.AddVector(New Rhino.Geometry.Line(base_point, New Rhino.Geometry.Vector3d(1, 0, 0)))
            Case "Unit_Y"
              list_of_vecs.Add(New GH_Vector(New Rhino.Geometry.Vector3d(0, 1, 0)))
              preview_util.AddVector(New Rhino.Geometry.Line(base_point, New Rhino.Geometry.Vector3d(0, 1, 0)))
            Case "Unit_Z"
              list_of_vecs.Add(New GH_Vector(New Rhino.Geometry.Vector3d(0, 0, 1)))
              preview_util.AddVector(New Rhino.Geometry.Line(base_point, New Rhino.Geometry.Vector3d(0, 0, 1)))
          End Select

          preview_util.Redraw()

        ElseIf rc = Rhino.Input.GetResult.[Nothing] Then
          ' Enter ends input and returns the list, which may be empty. Cancel leaves the loop and
          ' falls through to Nothing.
          Return list_of_vecs

        Else
          Exit While
        End If

      End While

    Catch ex As Exception
    Finally
      ' Runs on every exit path, including the early return, so the preview is always removed.
      preview_util.Dispose()
      preview_util = Nothing
    End Try

    ' Catches all exceptions and all cancel or other NON-new point getresults.
    Return Nothing
  End Function


End Module
End Namespace
