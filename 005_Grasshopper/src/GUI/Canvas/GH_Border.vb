' GH_Border pairs a rectangle with a GH_BorderTopology and maps that topology to a resize cursor.
' CreateBorders cuts the margins of a box into up to eight strips: four corners, then four edges
' that run between them. GH_ResizeBorder adds drag-resizing on top of this. Setup stores the
' starting shape, pivot, cursor and size limits, and places the anchor opposite the grabbed edge.
' Solve is then called for each cursor position and scales the stored shape and pivot about that
' anchor, so Setup must run before Solve.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
Public Class GH_Border
  Private m_area As RectangleF
  Private ReadOnly m_topo As GH_BorderTopology

  Public Sub New(ByVal rectangle As RectangleF, ByVal topology As GH_BorderTopology)
    Me.m_area = rectangle
    Me.m_topo = topology
  End Sub

  Public ReadOnly Property Region As RectangleF
    Get
      Return Me.m_area
    End Get
  End Property

  Public ReadOnly Property Topology As GH_BorderTopology
    Get
      Return Me.m_topo
    End Get
  End Property

  ''' <summary>
  ''' RectangleF.Contains excludes the right and bottom edges, so a point exactly on Right or Bottom
  ''' is outside.
  ''' </summary>
  Public Function Contains(ByVal pt As PointF) As Boolean
    Return Me.m_area.Contains(pt)
  End Function

  ''' <summary>
  ''' All gets the four-way move cursor, and any topology not listed gets the default cursor.
  ''' </summary>
  Public ReadOnly Property Size_Cursor As Cursor
    Get
      Select Case Me.m_topo
        Case GH_BorderTopology.Top, GH_BorderTopology.Bottom
          Return Cursors.SizeNS

        Case GH_BorderTopology.Left, GH_BorderTopology.Right
          Return Cursors.SizeWE

        Case GH_BorderTopology.TopLeft, GH_BorderTopology.BottomRight
          Return Cursors.SizeNWSE

        Case GH_BorderTopology.TopRight, GH_BorderTopology.BottomLeft
          Return Cursors.SizeNESW

        Case GH_BorderTopology.All
          Return Cursors.SizeAll

        Case Else
          Return Cursors.Default
      End Select
    End Get
  End Property

  Public Shared Function CreateBorders(box As RectangleF, borderSize As Integer) As List(Of GH_Border)
    Return CreateBorders(box, borderSize, borderSize, borderSize, borderSize)
  End Function

  ''' <summary>
  ''' borderWidth is used for both the left and right sides, and borderHeight for both the top and
  ''' bottom.
  ''' </summary>
  Public Shared Function CreateBorders(box As RectangleF, borderWidth As Integer, borderHeight As Integer) As List(Of GH_Border)
    Return CreateBorders(box, borderWidth, borderWidth, borderHeight, borderHeight)
  End Function
  Public Shared Function CreateBorders(box As RectangleF, padding As Padding) As List(Of GH_Border)
    Return CreateBorders(box, padding.Left, padding.Right, padding.Top, padding.Bottom)
  End Function
  ''' <summary>
  ''' A side with size 0 or less gets no edge strip, and a corner is added only when both of its
  ''' sides are positive. Example: box 0,0,100,50 with every side 5 gives TopRight 95,0,5,5, Top
  ''' 5,0,90,5 and Left 0,5,5,40.
  ''' </summary>
  Public Shared Function CreateBorders(box As RectangleF, borderLeft As Integer, borderRight As Integer, borderTop As Integer, borderBottom As Integer) As List(Of GH_Border)

    Dim ret As New List(Of GH_Border)()
    ' The summed sizes are subtracted from the box width and height, so edge strips span only the
    ' gap between corners and do not overlap them.
    Dim bW = borderLeft + borderRight
    Dim bH = borderTop + borderBottom

    If borderRight > 0 AndAlso borderTop > 0 Then
      ret.Add(New GH_Border(New RectangleF(box.Right - borderRight, box.Top, borderRight, borderTop), GH_BorderTopology.TopRight))
    End If

    If borderLeft > 0 AndAlso borderTop > 0 Then
      ret.Add(New GH_Border(New RectangleF(box.Left, box.Top, borderLeft, borderTop), GH_BorderTopology.TopLeft))
    End If

    If borderLeft > 0 AndAlso borderBottom > 0 Then
      ret.Add(New GH_Border(New RectangleF(box.Left, box.Bottom - borderBottom, borderLeft, borderBottom), GH_BorderTopology.BottomLeft))
    End If

    If borderRight > 0 AndAlso borderBottom > 0 Then
      ret.Add(New GH_Border(New RectangleF(box.Right - borderRight, box.Bottom - borderBottom, borderRight, borderBottom), GH_BorderTopology.BottomRight))
    End If

    If borderTop > 0 Then
      ret.Add(New GH_Border(New RectangleF(box.Left + borderLeft, box.Top, box.Width - bW, borderTop), GH_BorderTopology.Top))
    End If

    If borderLeft > 0 Then
      ret.Add(New GH_Border(New RectangleF(box.Left, box.Top + borderTop, borderLeft, box.Height - bH), GH_BorderTopology.Left))
    End If

    If borderBottom > 0 Then
      ret.Add(New GH_Border(New RectangleF(box.Left + borderLeft, box.Bottom - borderBottom, box.Width - bW, borderBottom), GH_BorderTopology.Bottom))
    End If

    If borderRight > 0 Then
      ret.Add(New GH_Border(New RectangleF(box.Right - borderRight, box.Top + borderTop, borderRight, box.Height - bH), GH_BorderTopology.Right))
    End If

    Return ret
  End Function
End Class

Public Class GH_ResizeBorder
  Inherits GH_Border

  ''' <summary>
  ''' These start values are written by Setup and read by Solve. Solve never changes them, so each
  ''' call measures from the drag's start and not from the previous result.
  ''' </summary>
  Private m_initial_shape As RectangleF = RectangleF.Empty
  Private m_initial_pivot As PointF = PointF.Empty
  Private m_initial_cursor As PointF = PointF.Empty
  Private m_size_anchor As PointF = PointF.Empty
  Private m_limit_min As SizeF = SizeF.Empty
  ''' <summary>
  ''' Each axis defaults to Single.MaxValue, which means there is no upper size limit unless Setup
  ''' is given one.
  ''' </summary>
  Private m_limit_max As SizeF = New SizeF(Single.MaxValue, Single.MaxValue)

  Public Sub New(ByVal region As RectangleF, ByVal topology As GH_BorderTopology)
    MyBase.New(region, topology)
  End Sub

  ''' <summary>
  ''' Copies the region and topology of an existing border, such as one returned by CreateBorders.
  ''' </summary>
  Public Sub New(ByVal borders As GH_Border)
    MyBase.New(borders.Region, borders.Topology)
  End Sub

  ''' <summary>
  ''' Setup overwrites this value, so a custom anchor holds only if it is assigned after Setup.
  ''' </summary>
  Public Property Anchor As PointF
    Get
      Return m_size_anchor
    End Get
    Set(ByVal value As PointF)
      m_size_anchor = value
    End Set
  End Property

  Public Sub Setup(ByVal ShapeRegion As RectangleF, ByVal ShapePivot As PointF, ByVal MouseCursor As PointF)
    ' Overloads without limits use 0 as the minimum and Single.MaxValue as the maximum. The
    ' IGH_Attributes overloads take the shape from Bounds and the pivot from Pivot.
    Me.Setup(ShapeRegion, ShapePivot, MouseCursor, New SizeF(0, 0), New SizeF(Single.MaxValue, Single.MaxValue))
  End Sub
  Public Sub Setup(ByVal ShapeRegion As RectangleF, ByVal ShapePivot As PointF, ByVal MouseCursor As PointF, ByVal MinSize As SizeF)
    Me.Setup(ShapeRegion, ShapePivot, MouseCursor, MinSize, New SizeF(Single.MaxValue, Single.MaxValue))
  End Sub
  Public Sub Setup(ByVal att As IGH_Attributes, ByVal MouseCursor As PointF)
    Me.Setup(att.Bounds, att.Pivot, MouseCursor, New SizeF(0, 0), New SizeF(Single.MaxValue, Single.MaxValue))
  End Sub
  Public Sub Setup(ByVal att As IGH_Attributes, ByVal MouseCursor As PointF, ByVal MinSize As SizeF)
    Me.Setup(att.Bounds, att.Pivot, MouseCursor, MinSize, New SizeF(Single.MaxValue, Single.MaxValue))
  End Sub
  Public Sub Setup(ByVal att As IGH_Attributes, ByVal MouseCursor As PointF, ByVal MinSize As SizeF, ByVal MaxSize As SizeF)
    Me.Setup(att.Bounds, att.Pivot, MouseCursor, MinSize, MaxSize)
  End Sub
  Public Sub Setup(ByVal ShapeRegion As RectangleF, ByVal ShapePivot As PointF, _
                               ByVal MouseCursor As PointF, ByVal MinSize As SizeF, ByVal MaxSize As SizeF)
    Me.m_initial_shape = ShapeRegion
    Me.m_initial_pivot = ShapePivot
    Me.m_initial_cursor = MouseCursor
    Me.m_limit_min = MinSize
    Me.m_limit_max = MaxSize

    ' The anchor is the corner opposite the grabbed side, so that corner stays fixed while the
    ' shape scales. All, or any other topology, throws, so a resize cannot start from a move
    ' border.
    Select Case Me.Topology
      Case GH_BorderTopology.TopLeft, GH_BorderTopology.Top, GH_BorderTopology.Left
        Me.m_size_anchor = New PointF(ShapeRegion.Right, ShapeRegion.Bottom)

      Case GH_BorderTopology.BottomRight, GH_BorderTopology.Bottom, GH_BorderTopology.Right
        Me.m_size_anchor = New PointF(ShapeRegion.Left, ShapeRegion.Top)

      Case GH_BorderTopology.TopRight
        Me.m_size_anchor = New PointF(ShapeRegion.Left, ShapeRegion.Bottom)

      Case GH_BorderTopology.BottomLeft
        Me.m_size_anchor = New PointF(ShapeRegion.Right, ShapeRegion.Top)

      Case Else
        Throw New Exception("Resizing operation cannot be started on an ambiguous edge")

    End Select
  End Sub

  Public Sub Solve(ByVal nCursor As PointF, <Out()> ByRef new_shape As RectangleF, <Out()> ByRef new_pivot As PointF)
    new_shape = Me.m_initial_shape
    new_pivot = Me.m_initial_pivot

    ' dx and dy are positive when the cursor has moved left or up since Setup.
    Dim dx = Me.m_initial_cursor.X - nCursor.X
    Dim dy = Me.m_initial_cursor.Y - nCursor.Y

    ' A pure side edge ignores movement along the other axis, so dragging the Right edge changes
    ' only the width.
    Select Case Me.Topology
      Case GH_BorderTopology.Left, GH_BorderTopology.Right
        dy = 0

      Case GH_BorderTopology.Top, GH_BorderTopology.Bottom
        dx = 0
    End Select

    ' The signs are flipped for left and top grabs, so that moving outward always grows the shape:
    ' width and height are computed as initial size minus the delta.
    Select Case Me.Topology
      Case GH_BorderTopology.TopLeft, GH_BorderTopology.BottomLeft, GH_BorderTopology.Left
        dx = dx * -1
    End Select
    Select Case Me.Topology
      Case GH_BorderTopology.TopRight, GH_BorderTopology.TopLeft, GH_BorderTopology.Top
        dy = dy * -1
    End Select

    ' Example: Right edge, shape 0,0,100,50, cursor moved from x=100 to x=130. Then dx=-30,
    ' width=130, fx=1.3 and fy=1, and with the anchor at 0,0 the right side moves to 130.
    Dim width = Me.m_initial_shape.Width - dx
    Dim height = Me.m_initial_shape.Height - dy

    width = Math.Max(width, Me.m_limit_min.Width)
    width = Math.Min(width, Me.m_limit_max.Width)

    ' The width and height are clamped into the limits before the scale factors are taken, so the
    ' factors already respect the minimum and maximum size.
    Dim clampedHeight = Math.Min(Math.Max(height, Me.m_limit_min.Height), Me.m_limit_max.Height)
    Dim fx = width / Me.m_initial_shape.Width
    Dim fy = clampedHeight / Me.m_initial_shape.Height


    Dim s_pt1 As PointF = New PointF(Me.m_initial_shape.Left, Me.m_initial_shape.Top)
    Dim s_pt2 As PointF = New PointF(Me.m_initial_shape.Right, Me.m_initial_shape.Bottom)

    s_pt1 = GH_ResizeBorder.Scale(s_pt1, Me.m_size_anchor, fx, fy)
    s_pt2 = GH_ResizeBorder.Scale(s_pt2, Me.m_size_anchor, fx, fy)

    ' Taking the Min and Max of the scaled corners rebuilds the rectangle so that left and top are
    ' always the smaller coordinates.
    new_shape = RectangleF.FromLTRB( _
                  Math.Min(s_pt1.X, s_pt2.X), Math.Min(s_pt1.Y, s_pt2.Y), _
                  Math.Max(s_pt1.X, s_pt2.X), Math.Max(s_pt1.Y, s_pt2.Y))
    ' The pivot is scaled about the same anchor, so it keeps its relative position inside the
    ' resized shape.
    new_pivot = GH_ResizeBorder.Scale(new_pivot, Me.m_size_anchor, fx, fy)
  End Sub

  Private Shared Function Scale(ByVal initial As PointF, ByVal anchor As PointF, ByVal factor_x As Single, ByVal factor_y As Single) As PointF
    Dim scaledX As Single = GH_ResizeBorder.Scale(initial.X, anchor.X, factor_x)
    Dim scaledY As Single = GH_ResizeBorder.Scale(initial.Y, anchor.Y, factor_y)
    Return New PointF(scaledX, scaledY)
  End Function

  Private Shared Function Scale(ByVal initial As Single, ByVal anchor As Single, ByVal factor As Single) As Single
    ' A point on the anchor stays put. Example: anchor 0, initial 100, factor 1.3 gives 130.
    Return anchor + (factor * (initial - anchor))
  End Function

End Class
End Namespace
