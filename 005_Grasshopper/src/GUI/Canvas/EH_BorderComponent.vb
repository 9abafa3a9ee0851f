' Splits a rectangle into resize grips and turns a drag on one grip into a new rectangle.
' CreateBorderComponents cuts up to eight EH_BorderComponent strips from the inside of a box: four
' corners and four edges. Each strip is tagged with an EH_BorderIndex, which also picks its resize
' cursor. EH_ResizeBorderComponent is a grip that can resize. A Setup overload receives the shape,
' its pivot and the mouse position when a drag starts, and Anchor gives the point that stays
' fixed. Each Solve call then maps the current mouse position to a scaled shape and pivot,
' measured against the start values held in its fields.
Imports Grasshopper.GUI.Canvas
Imports System.Drawing


Namespace Grasshopper.GUI.Canvas
Public Class EH_BorderComponent
#Region "properties"
    ''' <summary>
    ''' Grip rectangle, in the same coordinates as the box given to CreateBorderComponents.
    ''' </summary>
    Protected m_Area As RectangleF
    Protected m_Index As EH_BorderIndex
#End Region

#Region "ctor"
    Public Sub New(nRectangle As RectangleF, nIndex As EH_BorderIndex)
        Me.m_Area = nRectangle
        Me.m_Index = nIndex
    End Sub
#End Region

#Region "properties"
    Public ReadOnly Property Region() As RectangleF
        Get
            Return Me.m_Area
        End Get
    End Property
    Public ReadOnly Property Index() As EH_BorderIndex
        Get
            Return Me.m_Index
        End Get
    End Property

    ''' <summary>
    ''' Top and bottom edges get a vertical cursor and left and right edges a horizontal one.
    ''' Diagonal corner pairs share a diagonal cursor, All gets the four-way cursor, and any other
    ''' index gets the default arrow.
    ''' </summary>
    Public ReadOnly Property Size_Cursor() As System.Windows.Forms.Cursor
        Get
            Select Case m_Index
                Case EH_BorderIndex.Top, EH_BorderIndex.Bottom
                    Return System.Windows.Forms.Cursors.SizeNS
                Case EH_BorderIndex.Left, EH_BorderIndex.Right
                    Return System.Windows.Forms.Cursors.SizeWE
                Case EH_BorderIndex.TopLeft, EH_BorderIndex.BottomRight
                    Return System.Windows.Forms.Cursors.SizeNWSE
                Case EH_BorderIndex.TopRight, EH_BorderIndex.BottomLeft
                    Return System.Windows.Forms.Cursors.SizeNESW
                Case EH_BorderIndex.All
                    Return System.Windows.Forms.Cursors.SizeAll
                Case Else
                    Return System.Windows.Forms.Cursors.Default
            End Select
        End Get
    End Property
#End Region

#Region "methods"
    Public Shared Function CreateBorderComponents(ByVal Box As RectangleF, ByVal GripSize As Integer) As List(Of EH_BorderComponent)
        Return CreateBorderComponents(Box, GripSize, GripSize, GripSize, GripSize)
    End Function
    ''' <summary>
    ''' GripWidth sizes the left and right grips, and GripHeight sizes the top and bottom ones.
    ''' </summary>
    Public Shared Function CreateBorderComponents(ByVal Box As RectangleF, ByVal GripWidth As Integer, ByVal GripHeight As Integer) As List(Of EH_BorderComponent)
        Return CreateBorderComponents(Box, GripWidth, GripWidth, GripHeight, GripHeight)
    End Function
    ''' <summary>
    ''' Corners are added first, then edges. A corner needs both adjoining sizes above zero, while
    ''' an edge needs only its own, so a zero size drops that side and its two corners. Edge strips
    ''' run between the corners. For example, Box (0,0,100,50) with every size 5 gives TopRight
    ''' (95,0,5,5), Top (5,0,90,5) and Left (0,5,5,40).
    ''' </summary>
    Public Shared Function CreateBorderComponents(ByVal Box As RectangleF, ByVal L As Integer, ByVal R As Integer, ByVal T As Integer, ByVal B As Integer) As List(Of EH_BorderComponent)
        Dim output As New List(Of EH_BorderComponent)

        ' Thickness taken by the corners on each axis, subtracted from the edge lengths.
        Dim LR As Integer = L + R
        Dim TB As Integer = T + B

        If R > 0 AndAlso T > 0 Then
            output.Add(New EH_BorderComponent(New RectangleF(Box.Right - R, Box.Top, R, T), EH_BorderIndex.TopRight))
        End If
        If L > 0 AndAlso T > 0 Then
            output.Add(New EH_BorderComponent(New RectangleF(Box.Left, Box.Top, L, T), EH_BorderIndex.TopLeft))
        End If
        If L > 0 AndAlso B > 0 Then
            output.Add(New EH_BorderComponent(New RectangleF(Box.Left, Box.Bottom - B, L, B), EH_BorderIndex.BottomLeft))
        End If
        If R > 0 AndAlso B > 0 Then
            output.Add(New EH_BorderComponent(New RectangleF(Box.Right - R, Box.Bottom - B, R, B), EH_BorderIndex.BottomRight))
        End If
        If T > 0 Then
            output.Add(New EH_BorderComponent(New RectangleF(Box.Left + L, Box.Top, Box.Width - LR, T), EH_BorderIndex.Top))
        End If
        If L > 0 Then
            output.Add(New EH_BorderComponent(New RectangleF(Box.Left, Box.Top + T, L, Box.Height - TB), EH_BorderIndex.Left))
        End If
        If B > 0 Then
            output.Add(New EH_BorderComponent(New RectangleF(Box.Left + L, Box.Bottom - B, Box.Width - LR, B), EH_BorderIndex.Bottom))
        End If
        If R > 0 Then
            output.Add(New EH_BorderComponent(New RectangleF(Box.Right - R, Box.Top + T, R, Box.Height - TB), EH_BorderIndex.Right))
        End If

        Return output
    End Function

#End Region

End Class

#Region "EH_ResizeBorderComponent"

Public Class EH_ResizeBorderComponent
    Inherits EH_BorderComponent

#Region "properties"
    ''' <summary>
    ''' Shape, pivot and mouse position at the start of the drag; every Solve measures against these
    ''' rather than against the previous move.
    ''' </summary>
    Protected m_initial_shape As RectangleF
    Protected m_initial_pivot As PointF
    Protected m_initial_cursor As PointF

    ''' <summary>
    ''' Fixed point of the scaling, set only through Anchor.
    ''' </summary>
    Protected m_size_anchor As PointF
    ''' <summary>
    ''' Clamps for the new width and height. The shorter Setup overloads pass zero and
    ''' Single.MaxValue for the limits they omit, which leaves those limits effectively open.
    ''' </summary>
    Protected m_limit_min As SizeF
    Protected m_limit_max As SizeF

    Public Property Anchor() As PointF
        Get
            Return Me.m_size_anchor
        End Get
        Set(ByVal value As PointF)
            Me.m_size_anchor = value
        End Set
    End Property
#End Region

#Region "methods"
    Public Overloads Sub Setup(ByVal ShapeRegion As RectangleF, ByVal ShapePivot As PointF, ByVal MouseCursor As PointF)
        Setup(ShapeRegion, ShapePivot, MouseCursor, New SizeF(0, 0), New SizeF(Single.MaxValue, Single.MaxValue))
    End Sub
    Public Overloads Sub Setup(ByVal ShapeRegion As RectangleF, ByVal ShapePivot As PointF, ByVal MouseCursor As PointF, ByVal MinSize As SizeF)
        Setup(ShapeRegion, ShapePivot, MouseCursor, MinSize, New SizeF(Single.MaxValue, Single.MaxValue))
    End Sub
    ''' <summary>
    ''' Takes the start shape and pivot from the attributes' BoundingBox and Pivot.
    ''' </summary>
    Public Overloads Sub Setup(ByVal att As Kernel.IEH_Attributes, ByVal MouseCursor As PointF)
        Setup(att.BoundingBox, att.Pivot, MouseCursor, New SizeF(0, 0), New SizeF(Single.MaxValue, Single.MaxValue))
    End Sub
    Public Overloads Sub Setup(ByVal att As Kernel.IEH_Attributes, ByVal MouseCursor As PointF, ByVal MinSize As SizeF)
        Setup(att.BoundingBox, att.Pivot, MouseCursor, MinSize, New SizeF(Single.MaxValue, Single.MaxValue))
    End Sub
    Public Overloads Sub Setup(ByVal att As Kernel.IEH_Attributes, ByVal MouseCursor As PointF, ByVal MinSize As SizeF, ByVal MaxSize As SizeF)
        Setup(att.BoundingBox, att.Pivot, MouseCursor, MinSize, MaxSize)
    End Sub

    ''' <summary>
    ''' Turns the mouse offset since the drag began into new width and height ratios. It then scales
    ''' both corners of the start shape, and the start pivot, about the anchor.
    ''' </summary>
    Public Sub Solve(ByVal nCursor As PointF, _
                     <System.Runtime.InteropServices.Out()> ByRef new_shape As RectangleF, _
                     <System.Runtime.InteropServices.Out()> ByRef new_pivot As PointF)

        new_shape = Me.m_initial_shape
        new_pivot = Me.m_initial_pivot
        Dim dx, dy, rx, ry As Single
        Dim LT, RB As PointF
        Dim target_rectangle As RectangleF = Me.m_initial_shape
        Dim current_cursor As PointF = nCursor
        ' Positive when the mouse has moved left or up from where the drag began.
        dx = Me.m_initial_cursor.X - nCursor.X
        dy = Me.m_initial_cursor.Y - nCursor.Y

        ' Side edges ignore vertical motion and top/bottom edges ignore horizontal motion; corners
        ' and All keep both.
        Select Case Me.Index
            Case EH_BorderIndex.Left, EH_BorderIndex.Right
                dy = 0
            Case EH_BorderIndex.Top, EH_BorderIndex.Bottom
                dx = 0
        End Select

        ' Flipped for left and top grips, so that dragging away from the box gives a negative
        ' delta on every side and therefore a larger size.
        Select Case Me.Index
            Case EH_BorderIndex.TopLeft, EH_BorderIndex.BottomLeft, EH_BorderIndex.Left
                dx *= -1
        End Select
        Select Case Me.Index
            Case EH_BorderIndex.TopRight, EH_BorderIndex.TopLeft, EH_BorderIndex.Top
                dy *= -1
        End Select

        Dim w, h As Single
        w = Me.m_initial_shape.Width - dx
        h = Me.m_initial_shape.Height - dy
        ' Clamped before the ratios are taken, so the scaled shape stays within the limits.
        w = Math.Max(w, Me.m_limit_min.Width)
        w = Math.Min(w, Me.m_limit_max.Width)
        h = Math.Max(h, Me.m_limit_min.Height)
        h = Math.Min(h, Me.m_limit_max.Height)
        ' Ratio of new size to start size. Example: start width 100 and the Right grip dragged 20
        ' to the right gives dx = -20, w = 120 and rx = 1.2.
        rx = w / (Me.m_initial_shape.Width)
        ry = h / (Me.m_initial_shape.Height)

        LT = New PointF(Me.m_initial_shape.Left, Me.m_initial_shape.Top)
        RB = New PointF(Me.m_initial_shape.Right, Me.m_initial_shape.Bottom)
        ' Both corners scale about the anchor. With anchor (0,0) in the example above, corner
        ' (100,50) becomes (120,50) and (0,0) stays put.
        LT = Scale(LT, Me.m_size_anchor, rx, ry)
        RB = Scale(RB, Me.m_size_anchor, rx, ry)

        ' Min and Max keep left/top at or below right/bottom, whatever order the scaled corners
        ' come out in.
        new_shape = RectangleF.FromLTRB(Math.Min(LT.X, RB.X), Math.Min(LT.Y, RB.Y), Math.Max(LT.X, RB.X), Math.Max(LT.Y, RB.Y))
        ' The pivot moves with the shape; in the example above, (10,10) becomes (12,10).
        new_pivot = Scale(new_pivot, Me.m_size_anchor, rx, ry)
    End Sub

    Private Shared Function Scale(ByVal initial As PointF, ByVal anchor As PointF, ByVal factor_x As Single, ByVal factor_y As Single) As PointF
        Dim Sx As Single = Scale(initial.X, anchor.X, factor_x)
        Dim Sy As Single = Scale(initial.Y, anchor.Y, factor_y)
        Return New PointF(Sx, Sy)
    End Function
    Private Shared Function Scale(ByVal initial As Single, ByVal anchor As Single, ByVal factor As Single) As Single
        ' Multiplies a coordinate's distance from the anchor by factor. For example, anchor 10,
        ' initial 30 and factor 2 give 50.
        Return anchor + factor * (initial - anchor)
    End Function

#End Region

End Class

#End Region

End Namespace
