' Packs rectangles edge to edge inside an area, either vertically or horizontally. ByIndex keeps
' list order, while ByPosition orders by the current coordinate. Every result list has the same
' length and index order as the input, and sizes are kept, so the stack may run past the area.
' With expand set, each item is stretched across the area's other dimension. The radical overloads
' hold one item out, pack the rest, and shift the items past it to open a gap where it sits.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Layout

  Public NotInheritable Class GH_GenericLayout
    ''' <summary>
    ''' Only shared members exist, so no instance can be created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Items are placed from area.Top downwards; heights 10, 20 and 5 with area.Top 100 give Y
    ''' values 100, 110 and 130.
    ''' </summary>
    Public Shared Function Vertical_ByIndex(area As Rectangle, stack As List(Of Rectangle), expand As Boolean) As List(Of Rectangle)
      Dim layout As New List(Of Rectangle)(stack.Count)
      Dim top As Integer = area.Top
      For i As Integer = 0 To stack.Count - 1
        If (expand) Then
          layout.Add(New Rectangle(area.X, top, area.Width, stack.Item(i).Height))
        Else
          layout.Add(New Rectangle(stack.Item(i).X, top, stack.Item(i).Width, stack.Item(i).Height))
        End If
        top += stack.Item(i).Height
      Next
      Return layout
    End Function

    ''' <summary>
    ''' Horizontal version of Vertical_ByIndex, starting at area.Left and stretching to area.Top and
    ''' area.Height when expanding.
    ''' </summary>
    Public Shared Function Horizontal_ByIndex(area As Rectangle, stack As List(Of Rectangle), expand As Boolean) As List(Of Rectangle)
      Dim layout As New List(Of Rectangle)(stack.Count)
      Dim left As Integer = area.Left
      For i As Integer = 0 To stack.Count - 1
        If (expand) Then
          layout.Add(New Rectangle(left, area.Top, stack.Item(i).Width, area.Height))
        Else
          layout.Add(New Rectangle(left, stack.Item(i).Top, stack.Item(i).Width, stack.Item(i).Height))
        End If
        left += stack.Item(i).Width
      Next
      Return layout
    End Function

    ''' <summary>
    ''' Indices are sorted by Y and stacked in that order, but each result is written back at its
    ''' original index. For Y values 50, 10, 30 and heights 5, 6, 7 with area.Top 0, the order is 1,
    ''' 2, 0, giving Y values 13, 0 and 6 by index. Array.Sort does not keep the order of equal Y
    ''' values.
    ''' </summary>
    Public Shared Function Vertical_ByPosition(area As Rectangle, stack As List(Of Rectangle), expand As Boolean) As List(Of Rectangle)
      Dim itm(stack.Count - 1) As Integer
      Dim keys(stack.Count - 1) As Integer
      Dim layout As New List(Of Rectangle)(stack.Count)
      For i As Integer = 0 To stack.Count - 1
        itm(i) = i
        keys(i) = stack.Item(i).Y
        ' Pre-filled so the indexed writes in the next loop have slots to write into.
        layout.Add(stack.Item(i))
      Next
      Array.Sort(keys, itm)
      Dim top As Integer = area.Top
      For i As Integer = 0 To stack.Count - 1
        Dim ix As Integer = itm(i)
        If (expand) Then
          layout.Item(ix) = New Rectangle(area.X, top, area.Width, stack.Item(ix).Height)
        Else
          layout.Item(ix) = New Rectangle(stack.Item(ix).X, top, stack.Item(ix).Width, stack.Item(ix).Height)
        End If
        top += stack.Item(ix).Height
      Next
      Return layout
    End Function

    ''' <summary>
    ''' The radical item is held out and keeps its own Y. The other items are packed without it, and
    ''' each one whose vertical midpoint lies below the held item's top moves down by the held
    ''' item's height. With packed items at 0-10 and 10-30 and a held item of top 15 and height 8,
    ''' the midpoints are 5 and 20, so only the second moves, to 18-38. A non-negative radical must
    ''' be a valid index, or RemoveAt throws.
    ''' </summary>
    Public Shared Function Vertical_ByPosition(area As Rectangle, stack As List(Of Rectangle), expand As Boolean, radical As Integer) As List(Of Rectangle)
      If (radical < 0) Then Return Vertical_ByPosition(area, stack, expand)

      Dim otherStack As New List(Of Rectangle)(stack.Count)
      otherStack.AddRange(stack)
      otherStack.RemoveAt(radical)
      otherStack = Vertical_ByPosition(area, otherStack, expand)

      Dim activeRect As Rectangle = stack.Item(radical)
      If (expand) Then
        activeRect.X = area.X
        activeRect.Width = area.Width
      End If
      For i As Integer = 0 To otherStack.Count - 1
        Dim r As Rectangle = otherStack.Item(i)
        If (0.5 * (r.Top + r.Bottom) > activeRect.Top) Then
          r.Y += activeRect.Height
        End If
        otherStack.Item(i) = r
      Next
      ' Putting the held item back at its index keeps the output aligned with the input.
      otherStack.Insert(radical, activeRect)
      Return otherStack
    End Function

    ''' <summary>
    ''' Horizontal version of Vertical_ByPosition, sorting by X and stacking from area.Left.
    ''' </summary>
    Public Shared Function Horizontal_ByPosition(area As Rectangle, stack As List(Of Rectangle), expand As Boolean) As List(Of Rectangle)
      Dim itm(stack.Count - 1) As Integer
      Dim keys(stack.Count - 1) As Integer
      Dim layout As New List(Of Rectangle)(stack.Count)
      For i As Integer = 0 To stack.Count - 1
        itm(i) = i
        keys(i) = stack.Item(i).X
        layout.Add(stack.Item(i))
      Next
      Array.Sort(keys, itm)
      Dim left As Integer = area.Left
      For i As Integer = 0 To stack.Count - 1
        Dim ix As Integer = itm(i)
        If (expand) Then
          layout.Item(ix) = New Rectangle(left, area.Y, stack.Item(ix).Width, area.Height)
        Else
          layout.Item(ix) = New Rectangle(left, stack.Item(ix).Y, stack.Item(ix).Width, stack.Item(ix).Height)
        End If
        left += stack.Item(ix).Width
      Next
      Return layout
    End Function

    ''' <summary>
    ''' Horizontal version of the radical overload: others whose horizontal midpoint lies right of
    ''' the held item's left edge shift right by its width.
    ''' </summary>
    Public Shared Function Horizontal_ByPosition(area As Rectangle, stack As List(Of Rectangle), expand As Boolean, radical As Integer) As List(Of Rectangle)
      If (radical < 0) Then Return Horizontal_ByPosition(area, stack, expand)

      Dim otherStack As New List(Of Rectangle)(stack.Count)
      otherStack.AddRange(stack)
      otherStack.RemoveAt(radical)
      otherStack = Horizontal_ByPosition(area, otherStack, expand)

      Dim activeRect As Rectangle = stack.Item(radical)
      If (expand) Then
        activeRect.Y = area.Y
        activeRect.Height = area.Height
      End If
      For i As Integer = 0 To otherStack.Count - 1
        Dim r As Rectangle = otherStack.Item(i)
        If (0.5 * (r.Left + r.Right) > activeRect.Left) Then
          r.X += activeRect.Width
        End If
        otherStack.Item(i) = r
      Next
      otherStack.Insert(radical, activeRect)
      Return otherStack
    End Function

  End Class

End Namespace
