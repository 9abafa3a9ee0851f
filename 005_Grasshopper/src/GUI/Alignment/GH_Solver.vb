' Aligns and evenly spaces a set of rectangles inside a reference region. Boxes are collected
' through the constructor or AddBox, and the region is either set directly or computed by
' CreateAutoRegion. Solve runs one alignment step and then one distribution step, feeding the
' first step's output into the second. Every static helper takes the region and a list, and
' returns rectangles in the same order as the input, with only X or only Y changed.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Alignment

  Public Class GH_Solver

    ''' <summary>
    ''' Input rectangles, kept in the order they were added. Solve reads this list but never writes
    ''' to it.
    ''' </summary>
    Protected m_boxes As New List(Of RectangleF)
    ''' <summary>
    ''' Reference frame that every alignment and distribution is measured against. It is only
    ''' recomputed when CreateAutoRegion is called, so boxes added later with AddBox do not grow it
    ''' on their own.
    ''' </summary>
    Protected m_region As RectangleF

    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal boxes As IEnumerable(Of RectangleF))
      MyBase.New()
      m_boxes.AddRange(boxes)
      CreateAutoRegion()
    End Sub

    Public Sub AddBox(ByVal box As RectangleF)
      m_boxes.Add(box)
    End Sub

    Public Property Region() As RectangleF
      Get
        Return (m_region)
      End Get
      Set(ByVal value As RectangleF)
        m_region = value
      End Set
    End Property
    ''' <summary>
    ''' Unions all boxes into the region. With no boxes the region is Empty, and with one box it is
    ''' that box. For example, boxes (0,0,10,10) and (20,5,10,10) give (0,0,30,15). Starting from
    ''' the first box, rather than from Empty, keeps the origin out of the union.
    ''' </summary>
    Public Sub CreateAutoRegion()
      m_region = RectangleF.Empty
      If m_boxes.Count = 0 Then Exit Sub

      m_region = m_boxes(0)
      If m_boxes.Count = 1 Then Exit Sub

      For Each b As RectangleF In m_boxes
        m_region = System.Drawing.RectangleF.Union(m_region, b)
      Next
    End Sub
    ''' <summary>
    ''' Grows the region by x on the left and right and by y on the top and bottom. For example,
    ''' Inflate(2,3) on (0,0,30,15) gives (-2,-3,34,21).
    ''' </summary>
    Public Sub Inflate(ByVal x As Single, ByVal y As Single)
      m_region.Inflate(x, y)
    End Sub

    ''' <summary>
    ''' If neither enum value matches a case, bLst remains m_boxes itself. Distributing fewer than
    ''' two boxes also hands back its input list, so the returned list can be the solver's own list
    ''' rather than a new one.
    ''' </summary>
    Public Function Solve(ByVal align As GH_Align, ByVal distribute As GH_Distribute) As List(Of RectangleF)
      Dim bLst As List(Of RectangleF) = m_boxes
      'Align
      Select Case align
        Case GH_Align.Left : bLst = Align_Left(m_region, bLst)
        Case GH_Align.Top : bLst = Align_Top(m_region, bLst)
        Case GH_Align.Right : bLst = Align_Right(m_region, bLst)
        Case GH_Align.Bottom : bLst = Align_Bottom(m_region, bLst)
        Case GH_Align.Horizontal : bLst = Align_Horizontal(m_region, bLst)
        Case GH_Align.Vertical : bLst = Align_Vertical(m_region, bLst)
      End Select

      'Distribute
      Select Case distribute
        Case GH_Distribute.Vertical : bLst = Distribute_Vertical(m_region, bLst)
        Case GH_Distribute.Horizontal : bLst = Distribute_Horizontal(m_region, bLst)
      End Select
      Return (bLst)
    End Function

    Public Shared Function Align_Left(ByVal region As RectangleF, ByVal boxes As List(Of RectangleF)) As List(Of RectangleF)
      Dim result As New List(Of RectangleF)(boxes.Count)

      For i As Integer = 0 To boxes.Count - 1
        Dim bc As RectangleF = boxes.Item(i)
        bc.X = region.X
        result.Add(bc)
      Next
      Return (result)
    End Function
    ''' <summary>
    ''' Right edges are placed on the region's right edge. For example, with region X=0 and
    ''' Width=100, a box 20 wide gets X=80.
    ''' </summary>
    Public Shared Function Align_Right(ByVal region As RectangleF, ByVal boxes As List(Of RectangleF)) As List(Of RectangleF)
      Dim result As New List(Of RectangleF)(boxes.Count)

      For i As Integer = 0 To boxes.Count - 1
        Dim bc As RectangleF = boxes.Item(i)
        bc.X = region.Right - bc.Width
        result.Add(bc)
      Next
      Return (result)
    End Function
    ''' <summary>
    ''' Centres each box horizontally on the region's vertical centre line. For example, with region
    ''' X=0 and Width=100, a 20-wide box gets X=40. Y is left unchanged.
    ''' </summary>
    Public Shared Function Align_Vertical(ByVal region As RectangleF, ByVal boxes As List(Of RectangleF)) As List(Of RectangleF)
      Dim result As New List(Of RectangleF)(boxes.Count)

      Dim centerX As Single = region.X + 0.5F * region.Width
      For i As Integer = 0 To boxes.Count - 1
        Dim bc As RectangleF = boxes.Item(i)
        bc.X = centerX - 0.5F * bc.Width
        result.Add(bc)
      Next
      Return (result)
    End Function
    Public Shared Function Align_Top(ByVal region As RectangleF, ByVal boxes As List(Of RectangleF)) As List(Of RectangleF)
      Dim result As New List(Of RectangleF)(boxes.Count)

      For i As Integer = 0 To boxes.Count - 1
        Dim bc As RectangleF = boxes.Item(i)
        bc.Y = region.Y
        result.Add(bc)
      Next
      Return (result)
    End Function
    Public Shared Function Align_Bottom(ByVal region As RectangleF, ByVal boxes As List(Of RectangleF)) As List(Of RectangleF)
      Dim result As New List(Of RectangleF)(boxes.Count)

      For i As Integer = 0 To boxes.Count - 1
        Dim bc As RectangleF = boxes.Item(i)
        bc.Y = region.Bottom - bc.Height
        result.Add(bc)
      Next
      Return (result)
    End Function
    ''' <summary>
    ''' Centres each box vertically on the region's horizontal centre line. Only Y changes.
    ''' </summary>
    Public Shared Function Align_Horizontal(ByVal region As RectangleF, ByVal boxes As List(Of RectangleF)) As List(Of RectangleF)
      Dim result As New List(Of RectangleF)(boxes.Count)

      Dim centerY As Single = region.Y + 0.5F * region.Height
      For i As Integer = 0 To boxes.Count - 1
        Dim bc As RectangleF = boxes.Item(i)
        bc.Y = centerY - 0.5F * bc.Height
        result.Add(bc)
      Next
      Return (result)
    End Function

    ''' <summary>
    ''' Pairs a box centre coordinate with the box's position in the input list. Sorting these pairs
    ''' by value gives the spatial order without reordering the boxes themselves.
    ''' </summary>
    Private Class EH_ValueIndex
      Implements IComparable(Of EH_ValueIndex)
      Public value As Single
      Public index As Integer

      Public Sub New()
        MyBase.New()
      End Sub
      Public Sub New(ByVal new_value As Single, ByVal new_index As Integer)
        MyBase.New()
        value = new_value
        index = new_index
      End Sub

      Public Function CompareTo(ByVal other As EH_ValueIndex) As Integer Implements System.IComparable(Of EH_ValueIndex).CompareTo
        Return (value.CompareTo(other.value))
      End Function
    End Class

    ''' <summary>
    ''' Stacks the boxes top to bottom in the order of their centre Y, starting at region.Top, with
    ''' equal gaps between them. The gap is (region.Height minus the summed heights) / (count - 1),
    ''' so the last box ends at region.Bottom. For example, with region top 0 and height 100,
    ''' heights 10, 20, 10 give a gap of 30 and Y values 0, 40, 90. If the boxes are taller than the
    ''' region, the gap goes negative and the boxes overlap.
    ''' </summary>
    Public Shared Function Distribute_Vertical(ByVal region As RectangleF, ByVal boxes As List(Of RectangleF)) As List(Of RectangleF)
      If boxes.Count < 2 Then Return (boxes)

      Dim interp As Single
      Dim spare As Single
      Dim sum_h As Single = 0.0F
      Dim inds As New List(Of EH_ValueIndex)
      For i As Integer = 0 To boxes.Count - 1
        Dim bc As RectangleF = boxes.Item(i)
        sum_h += bc.Height
        inds.Add(New EH_ValueIndex(bc.Y + 0.5F * bc.Height, i))
      Next
      inds.Sort()

      spare = (region.Height - sum_h)
      interp = spare / (boxes.Count - 1)

      Dim result As New List(Of RectangleF)(boxes.Count)
      ' Pre-filling the result lets each box be written back at its original index, so the output
      ' keeps the input order.
      result.AddRange(boxes)

      Dim y As Single = region.Top
      For i As Integer = 0 To inds.Count - 1
        Dim ind As Integer = inds(i).index 'Index from sorted list
        Dim bc As RectangleF = boxes(ind) 'Actual element
        bc.Y = y
        result(ind) = bc 'Put it back in the result list.
        y += bc.Height + interp
      Next
      Return (result)
    End Function
    ''' <summary>
    ''' Horizontal counterpart of Distribute_Vertical: boxes are sorted by centre X and laid out
    ''' from region.Left with equal gaps, so the last right edge lands on region.Right.
    ''' </summary>
    Public Shared Function Distribute_Horizontal(ByVal region As RectangleF, ByVal boxes As List(Of RectangleF)) As List(Of RectangleF)
      If boxes.Count < 2 Then Return (boxes)

      Dim interp As Single
      Dim spare As Single
      Dim sum_w As Single = 0.0F
      Dim inds As New List(Of EH_ValueIndex)
      For i As Integer = 0 To boxes.Count - 1
        Dim bc As RectangleF = boxes.Item(i)
        sum_w += bc.Width
        inds.Add(New EH_ValueIndex(bc.X + 0.5F * bc.Width, i))
      Next
      inds.Sort()

      spare = (region.Width - sum_w)
      interp = spare / (boxes.Count - 1)

      Dim result As New List(Of RectangleF)(boxes.Count)
      result.AddRange(boxes)

      Dim x As Single = region.Left
      For i As Integer = 0 To inds.Count - 1
        Dim ind As Integer = inds.Item(i).index 'Index from sorted list
        Dim bc As RectangleF = boxes.Item(ind) 'Actual element
        bc.X = x
        result(ind) = bc 'Put it back in the result list.
        x += bc.Width + interp
      Next
      Return (result)
    End Function

  End Class

End Namespace
