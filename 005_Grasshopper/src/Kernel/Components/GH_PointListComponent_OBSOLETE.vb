' Shows an ordered list of points in the Rhino viewport as floating index numbers joined by dotted
' lines, and produces no outputs. On the first iteration of each solution, SolveInstance replaces
' the shared GH_ListBucket; every later iteration adds one GH_PointList to that same bucket.
' BakePreview hands the bucket to the display conduit. The conduit then calls Grow, which widens
' the clipping box, and Draw, which renders the labels and lines. ClearData empties the bucket so
' stale lists stop drawing.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel.Parameters

Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Components
  Public Class GH_PointListComponent_OBSOLETE : Inherits GH_Component
    Public Sub New()
      MyBase.New("Point List", "Points", "Dispays the order of a list of Point coordinates", "Vector", "Point")
    End Sub
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.Register_PointParam("Points", "P", "Points to display", True)
      pManager.Register_BooleanParam("Tags", "T", "Draw point index numbers", True, False)
      pManager.Register_BooleanParam("Lines", "L", "Draw connecting lines", True, False)
      pManager.Item(0).Hidden = True
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

    End Sub
    Public Overrides Sub ClearData()
      MyBase.ClearData()
      ' Clearing also drops the accumulated bounding box, so Grow stops extending the clipping
      ' region for data that is gone.
      If Not m_ListBucket Is Nothing Then m_ListBucket.ClearLists()
    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' Iteration 0 starts a new solution, so one fresh bucket collects the lists from all
      ' iterations of this solve. The previous bucket is flagged as expired before it is dropped.
      If DA.Iteration = 0 Then
        If Not m_ListBucket Is Nothing Then m_ListBucket.Expired = True
        m_ListBucket = New GH_ListBucket(Me)
      End If

      Dim pts As New List(Of GH_Point)
      Dim bDrawIndices As GH_Boolean = Nothing
      Dim bDrawLines As GH_Boolean = Nothing

      ' If any input is missing, the iteration ends without adding a list. An empty point list is
      ' skipped the same way.
      If Not DA.GetDataList(0, pts) Then Return
      If Not DA.GetData(1, bDrawIndices) Then Return
      If Not DA.GetData(2, bDrawLines) Then Return
      If pts.Count = 0 Then Return

      ' Index labels are counted within this list only, so two iterations can each show an index
      ' 0.
      Dim l As New GH_PointList(pts, bDrawIndices.Value, bDrawLines.Value)
      m_ListBucket.AddList(l)

    End Sub
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me)
      html.Title = "Point List"
      html.Description = "This component will draw a list of points as a collection of floating index numbers with connecting lines. The indices represent the index of a point within its own data branch. Thus, it is possible to have more than one point with the same index inside a single parameter. <BR><BR> You can disable/enable index numbers and connector lines via the component menu."
      html.ContactURI = "contact@support.example"
      Return html.HtmlFormat
    End Function
    Public Overrides Sub BakePreview(ByVal iConduit As Display.GH_Conduit)
      If iConduit Is Nothing Then Return
      If Not m_ListBucket Is Nothing Then iConduit.AddBucket(m_ListBucket)
    End Sub
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_PointList
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{EBBFC236-0742-4cf2-874A-C0B2A105FF89}")
      End Get
    End Property
    ''' <summary>
    ''' Shared by SolveInstance, which fills it, BakePreview, which hands it to the conduit, and
    ''' ClearData, which empties it. It stays Nothing until the first solve.
    ''' </summary>
    Protected m_ListBucket As GH_ListBucket

#Region " Lists "
    Public Class GH_PointList

      ''' <summary>
      ''' Null or invalid points are kept as Nothing placeholders rather than dropped, so position i
      ''' in Points still matches input index i.
      ''' </summary>
      Public Sub New(ByVal pts As List(Of GH_Point), ByVal bDrawIndices As Boolean, ByVal bDrawLines As Boolean)
        m_pts = New List(Of On3dPoint)
        For Each pt As GH_Point In pts
          If pt Is Nothing OrElse Not pt.IsValid Then
            m_pts.Add(Nothing)
          Else
            m_pts.Add(New On3dPoint(pt.Point))
          End If
        Next
        m_indices = bDrawIndices
        m_lines = bDrawLines
      End Sub

#Region " Members "
      Protected m_pts As List(Of On3dPoint)
      Public ReadOnly Property Points() As List(Of On3dPoint)
        Get
          Return m_pts
        End Get
      End Property

      Protected m_indices As Boolean
      Public ReadOnly Property DrawIndices() As Boolean
        Get
          Return m_indices
        End Get
      End Property

      Protected m_lines As Boolean
      Public ReadOnly Property DrawLines() As Boolean
        Get
          Return m_lines
        End Get
      End Property
#End Region

      ''' <summary>
      ''' Builds the axis-aligned box by scanning every non-Nothing point for per-axis minima and
      ''' maxima. For example, (1,5,0) and (3,2,4) give a box from (1,2,0) to (3,5,4).
      ''' </summary>
      Public Function BoundingBox() As OnBoundingBox
        Dim min_x As Double = Double.MaxValue
        Dim max_x, min_y, max_y, min_z, max_z As Double

        max_x = Double.MinValue
        min_y = Double.MaxValue
        max_y = Double.MinValue
        min_z = Double.MaxValue
        max_z = Double.MinValue

        For Each v As On3dPoint In Me.m_pts
          If v Is Nothing Then Continue For
          min_x = Math.Min(min_x, v.x)
          min_y = Math.Min(min_y, v.y)
          min_z = Math.Min(min_z, v.z)

          max_x = Math.Max(max_x, v.x)
          max_y = Math.Max(max_y, v.y)
          max_z = Math.Max(max_z, v.z)
        Next

        ' min_x is still at its start value only when every entry was Nothing, and then there is
        ' no box to report.
        If min_x = Double.MaxValue Then Return Nothing
        Return New OnBoundingBox(New On3dPoint(min_x, min_y, min_z), New On3dPoint(max_x, max_y, max_z))
      End Function
    End Class

    Public Class GH_ListBucket : Inherits Display.GH_BasicBucket

      Public Sub New(ByVal Owner As GH_PointListComponent_OBSOLETE)
        MyBase.New(Owner)
      End Sub

      Protected m_box As OnBoundingBox

#Region " Lists "
      Protected m_Lists As New List(Of GH_PointList)
      ''' <summary>
      ''' Keeps m_box as the union of the boxes of all added lists. A list with no valid points adds
      ''' no box, and it leaves an existing box unchanged.
      ''' </summary>
      Public Sub AddList(ByVal nList As GH_PointList)
        m_Lists.Add(nList)

        Dim nBox As OnBoundingBox = nList.BoundingBox()
        ' While no box exists yet, the new box is taken as is, even if it is Nothing. The first
        ' real box then becomes the accumulator that later unions grow in place.
        If m_box Is Nothing Then
          m_box = nBox
        ElseIf Not nBox Is Nothing Then
          m_box.Union(nBox)
        End If
      End Sub
      Public Sub ClearLists()
        m_box = Nothing
        m_Lists.Clear()
      End Sub
      ''' <summary>
      ''' Draws only on the wires channel, and draws nothing while the owning component is hidden.
      ''' </summary>
      Public Overrides Sub Draw(ByVal Conduit As Display.GH_Conduit, ByVal Channel As Display.GH_ConduitChannel)
        If Channel <> Display.GH_ConduitChannel.wires Then Return
        If m_Lists Is Nothing Then Return
        If m_Lists.Count = 0 Then Return
        If m_owner.Hidden Then Return

        Draw_SetupDefaultWireColour(Conduit)

        Dim xf As New OnXform
        ' The world-to-screen transform is fetched once per draw and reused to place every index
        ' label in screen coordinates.
        Conduit.Pipeline.VP.GetXform(IOn.coordinate_system.world_cs, IOn.coordinate_system.screen_cs, xf)


        For Each l As GH_PointList In m_Lists
          ' pA holds the previous valid point in the current list, so each dotted line joins
          ' consecutive valid points.
          Dim pA As On3dPoint = Nothing

          For i As Integer = 0 To l.Points.Count - 1

            ' A Nothing entry resets pA, so lines never bridge a gap. For points [A, Nothing, B,
            ' C], labels 0, 2 and 3 are drawn, and the only line is B–C.
            If l.Points(i) Is Nothing Then
              pA = Nothing
              Continue For
            End If

            If l.DrawIndices Then
              Dim pT As New On3dPoint(l.Points(i))
              pT.Transform(xf)
              ' The label is placed at the transformed point's screen x and y. The transformed z
              ' decides whether it is drawn: labels appear only when z is below 1.0.
              If pT.z < 1.0 Then
                Conduit.Pipeline.DrawString(i.ToString(), Conduit.CurrentWireColour, New On2dPoint(pT.x, pT.y), True)
              End If
            End If

            If l.DrawLines Then
              If Not pA Is Nothing Then
                Conduit.Viewport.DrawDottedLine(pA, l.Points(i))
              End If
            End If

            pA = l.Points(i)
          Next
        Next
      End Sub

      ''' <summary>
      ''' Does nothing until some list with a valid point has been added.
      ''' </summary>
      Public Overrides Sub Grow(ByVal Conduit As Display.IGH_ConduitClippingBox)
        If m_box Is Nothing Then Return
        Conduit.GrowClippingBox(m_box)
      End Sub
#End Region


    End Class

#End Region

  End Class
End Namespace
