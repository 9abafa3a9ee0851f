' Shows the current canvas document's undo records as a scrollable list of numbered, named rows.
' Setting Canvas subscribes to the canvas's document-switch event and to the current document's
' undo event, and both handlers only invalidate the list, so all drawing happens in
' undoList_Paint. Each paint rebuilds the row rectangles and record Guids from scratch, so those
' lists describe the most recent paint.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class GH_UndoServerBrowser

  Private m_canvas As GH_Canvas
  ''' <summary>
  ''' Fixed pixel height of every undo row; the scroll target height is the record count times this.
  ''' </summary>
  Private Const UndoBarHeight As Integer = 24
  Private m_undoCount As Integer = 0
  ''' <summary>
  ''' Rectangles of the rows drawn in the last paint, index-aligned with m_undoGuids; both are
  ''' cleared and refilled on each paint.
  ''' </summary>
  Private m_undoBoxes As List(Of Rectangle) = New List(Of Rectangle)
  Private m_undoGuids As List(Of Guid) = New List(Of Guid)

  Private Sub GH_UndoServerBrowser_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
  End Sub

  Public Property Canvas As GH_Canvas
    Get
      Return m_canvas
    End Get
    Set(ByVal value As GH_Canvas)
      ' Re-assigning the same canvas returns early so handlers are not attached twice.
      If (m_canvas Is value) Then Return
      ' Detach from the old canvas and its document first, otherwise the old objects would keep
      ' this browser referenced and keep triggering repaints.
      If (Not m_canvas Is Nothing) Then
        RemoveHandler m_canvas.DocumentChanged, AddressOf Me.CanvasDocumentChanged
        If (m_canvas.IsDocument) Then
          RemoveHandler m_canvas.Document.UndoStateChanged, AddressOf Me.DocumentUndoStateChanged
        End If
      End If
      m_canvas = value
      If (Not m_canvas Is Nothing) Then
        AddHandler m_canvas.DocumentChanged, AddressOf Me.CanvasDocumentChanged
        If (m_canvas.IsDocument) Then
          AddHandler m_canvas.Document.UndoStateChanged, AddressOf Me.DocumentUndoStateChanged
        End If
      End If
    End Set
  End Property
  Private ReadOnly Property Document As GH_Document
    Get
      If (m_canvas Is Nothing) Then
        Return Nothing
      End If
      Return m_canvas.Document
    End Get
  End Property
  ''' <summary>
  ''' Moves the undo subscription from the outgoing document to the incoming one; either side may be
  ''' Nothing when the canvas gains or loses a document.
  ''' </summary>
  Private Sub CanvasDocumentChanged(ByVal sender As Object, ByVal e As GH_CanvasDocumentChangedEventArgs)
    If (Not e.OldDocument Is Nothing) Then
      RemoveHandler e.OldDocument.UndoStateChanged, AddressOf Me.DocumentUndoStateChanged
    End If
    If (Not e.NewDocument Is Nothing) Then
      AddHandler e.NewDocument.UndoStateChanged, AddressOf Me.DocumentUndoStateChanged
    End If
    Me.undoList.Invalidate()
  End Sub
  Private Sub DocumentUndoStateChanged(ByVal sender As Object, ByVal e As GH_DocUndoEventArgs)
    Me.undoList.Invalidate()
  End Sub

  Private Function UndoIndexBox(ByVal box As Rectangle) As Rectangle
    box.Width = box.Height
    Return box
  End Function
  ''' <summary>
  ''' Leaves one row-height square free at each end for the index and action boxes; e.g. a 200x24
  ''' row gives a name box at X 24, width 152, and UndoActionBox gives X 176, width 24.
  ''' </summary>
  Private Function UndoNameBox(ByVal box As Rectangle) As Rectangle
    box.X += box.Height
    box.Width -= 2 * box.Height
    Return box
  End Function
  Private Function UndoActionBox(ByVal box As Rectangle) As Rectangle
    box.X = box.Right - box.Height
    box.Width = box.Height
    Return box
  End Function
  Private Sub undoScroll_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles undoScroll.SizeChanged
    undoScroll.ScreenHeight = undoScroll.ClientSize.Height
  End Sub
  Private Sub undoScroll_ScrollRatioChanged(ByVal sender As GH_VerticalScrollBar, ByVal ratio As Double) Handles undoScroll.ScrollRatioChanged
    undoList.Refresh()
  End Sub
  Private Sub undoList_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles undoList.Paint
    Dim doc = Document
    If (doc Is Nothing) Then
      ' Without a document the content height equals the visible height, so there is nothing to
      ' scroll.
      undoScroll.TargetHeight = undoScroll.ClientSize.Height
    Else
      undoScroll.TargetHeight = doc.UndoServer.UndoCount * UndoBarHeight
    End If
    m_undoCount = 0
    m_undoBoxes.Clear()
    m_undoGuids.Clear()
    e.Graphics.Clear(Me.undoList.BackColor)
    e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
    If (Not doc Is Nothing) Then
      ' Rows start at the scrollbar's offset and each advances it by 24, so rows scrolled above
      ' the top are not drawn but still push later rows down.
      Dim offset = undoScroll.ImpliedVerticalOffset
      Dim format = New StringFormat(StringFormatFlags.NoWrap)
      format.Alignment = StringAlignment.Near
      format.LineAlignment = StringAlignment.Center
      Dim stack = doc.UndoServer.UndoRecords
      If (Not stack Is Nothing) Then
        For i As Integer = 0 To stack.Count - 1
          Dim box = New Rectangle(0, offset, undoList.Width, UndoBarHeight)
          offset += box.Height
          If (box.Bottom >= 0) Then
            ' Rows are laid out top to bottom, so the first row past the bottom ends the loop.
            If (box.Top > undoList.Bottom) Then
              Exit For
            End If
            e.Graphics.DrawString(i.ToString + ".", undoList.Font, Brushes.Black, UndoIndexBox(box), format)
            e.Graphics.DrawString(stack(i).Name, undoList.Font, Brushes.Black, UndoNameBox(box), format)
            GH_GraphicsUtil.EtchFadingHorizontal(e.Graphics, 0, undoList.Right, box.Bottom, 200, 35)
            m_undoBoxes.Add(box)
            m_undoGuids.Add(stack(i).Guid)
          End If
        Next
      End If
      format.Dispose()
    End If
  End Sub
End Class
End Namespace
