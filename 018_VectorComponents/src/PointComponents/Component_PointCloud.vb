' Collects point clouds from the inputs during solving and draws them as fuzzy sprites in the
' viewport. Each solve iteration checks points, colours and size, then appends one draw list and
' its size to two parallel lists. Iteration 0 empties both lists. DrawViewportMeshes reads the
' lists by shared index and creates the sprite bitmap the first time it draws.
Imports Rhino
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Drawing
Imports Rhino.Display

Namespace VectorComponents.PointComponents
Public Class Component_PointCloud
  Inherits GH_Component

  Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
    Get
      Return MyBase.Icon
    End Get
  End Property
  Public Sub New()
    MyBase.New("Cloud Display", "Cloud", "Draw a collection of points as a fuzzy cloud", "Vector", "Point")
  End Sub
  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      Return GH_Exposure.hidden
    End Get
  End Property
  Public Overrides ReadOnly Property ComponentGuid As Guid
    Get
      Return New Guid("{059B72B0-9BB3-4542-A805-2DCD27493164}")
    End Get
  End Property
  Protected Overrides Sub RegisterInputParams(pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
    pManager.Register_PointParam("Points", "P", "Points to draw", GH_ParamAccess.list)
    pManager.Register_ColourParam("Colours", "C", "Colour for each point", GH_ParamAccess.list)
    pManager.Register_DoubleParam("Size", "S", "Size for each blob")
  End Sub
  Protected Overrides Sub RegisterOutputParams(pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
    'Nothing to register
  End Sub
  Private m_sprite As DisplayBitmap
  Private m_clouds As List(Of DisplayBitmapDrawList)
  Private m_sizes As List(Of Single)
  Protected Overrides Sub SolveInstance(DA As Grasshopper.Kernel.IGH_DataAccess)
    ' Clearing at the first iteration stops clouds from earlier solutions piling up, while later
    ' iterations of the same solution keep adding.
    If DA.Iteration = 0 Then
      m_clouds = New List(Of DisplayBitmapDrawList)()
      m_sizes = New List(Of Single)()
    End If

    Dim points As New List(Of Point3d)()
    Dim colours As New List(Of Color)()
    If Not DA.GetDataList(0, points) Then Return
    If Not DA.GetDataList(1, colours) Then Return
    Dim pointSize As Double
    If Not DA.GetData(2, pointSize) Then Return
    If pointSize <= 0 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Size must be a positive number") : Return
    ' A single colour is repeated to match the point count, so 5 points with 1 colour give 5
    ' copies; any other mismatch aborts this iteration.
    If points.Count <> colours.Count Then
      If colours.Count = 1 Then
        While colours.Count <> points.Count
          colours.Add(colours(0))
        End While
      Else
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "You must supply equal amounts of colours and points") : Return
      End If
    End If
    ' Walking backwards lets RemoveAt run without skipping entries. Removing the colour at the
    ' same index keeps each point paired with its colour.
    For i As Integer = points.Count - 1 To 0 Step -1
      If Not points(i).IsValid Then points.RemoveAt(i) : colours.RemoveAt(i)
    Next
    If points.Count = 0 Then Return

    Dim drawList As New DisplayBitmapDrawList()
    drawList.MaximumCachedSortLists = 200
    drawList.SetPoints(points, colours)
    ' The draw list and its size are added together, so index i in both lists always refers to the
    ' same cloud.
    m_clouds.Add(drawList)
    m_sizes.Add(Convert.ToSingle(pointSize))
  End Sub
  Public Overrides Sub DrawViewportMeshes(args As IGH_PreviewArgs)
    MyBase.DrawViewportMeshes(args)
    If m_clouds IsNot Nothing Then
      ' The sprite is built only once and reused by every later redraw.
      If m_sprite Is Nothing Then
        m_sprite = New DisplayBitmap(My.Resources.FuzzySprite_64x64)
      End If
      For i As Integer = 0 To m_clouds.Count - 1
        args.Display.DrawSprites(m_sprite, m_clouds(i), m_sizes(i), True)
      Next
    End If
  End Sub
End Class
End Namespace
