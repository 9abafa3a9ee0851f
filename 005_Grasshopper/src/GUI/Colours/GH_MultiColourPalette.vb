' Shows a wrapping grid of fixed 24-pixel colour swatches and tracks a blank, selected or active
' state for each one. Adding, removing or clearing colours changes the shared bucket list.
' LayoutBuckets then gives each bucket its rectangle, and DesiredHeight reads the last bucket's
' bottom, so layout must run before the height is computed. All drawing happens in
' OnPaintBackground, where active buckets are drawn last, over a dimming veil. A mouse-up selects,
' a double-click activates, and both raise SelectionChanged with event args that sort the buckets
' by state.
Imports System
Imports System.Collections
Imports System.Drawing
Imports System.Linq
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Collections.Generic

Namespace Grasshopper.GUI.Colours
''' <summary>
''' GH_MultiColourPalette is a User Control that contains a grid of colourbuckets
''' </summary>
Public Class GH_MultiColourPalette

#Region " Public Events "

  Public Event SelectionChanged(ByVal sender As GH_MultiColourPalette, ByVal e As GH_MultiColourPaletteEventArgs)

  Public Sub OnSelectionChanged()

    ' The args sort the buckets into new lists when they are created, but the bucket objects in
    ' those lists are the same ones the palette holds.
    Dim ev As New GH_MultiColourPaletteEventArgs(m_buckets)
    RaiseEvent SelectionChanged(Me, ev)

  End Sub

#End Region

#Region " Public Properties "

  Public ReadOnly Property Buckets() As List(Of GH_ColourBucket)
    Get
      ' Returns the live list, so a caller that edits it must call LayoutBuckets afterwards.
      Return m_buckets
    End Get
  End Property

  Public ReadOnly Property Colours() As List(Of Color)
    Get
      ' Builds a new list in bucket order on each call, so changing the result does not affect the
      ' palette.
      Dim ls As New List(Of Color)
      For Each bucket As GH_ColourBucket In m_buckets
        ls.Add(bucket.m_Colour)
      Next
      Return ls
    End Get
  End Property

#End Region

#Region " Public Methods "

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

  End Sub

  Public Function AnyActiveBuckets() As Boolean
    For Each bucket As GH_ColourBucket In m_buckets
      ' Stops at the first active bucket; an empty palette gives False.
      If (bucket.m_State = GH_ColourBucketState.Active) Then Return True
    Next
    Return False
  End Function

  Public Function ActiveBuckets() As List(Of GH_ColourBucket)
    Dim bks As New List(Of GH_ColourBucket)

    For Each bucket As GH_ColourBucket In m_buckets
      If bucket.m_State = GH_ColourBucketState.Active Then bks.Add(bucket)
    Next

    Return bks
  End Function

  Public Sub BlankAllBuckets()
    For Each bucket As GH_ColourBucket In m_buckets
      ' Changes state only; this neither repaints nor raises SelectionChanged.
      bucket.m_State = GH_ColourBucketState.Blank
    Next
  End Sub

  Public Sub ClearBuckets()
    m_buckets.Clear()
    LayoutBuckets()
    Me.Height = DesiredHeight()
  End Sub

  Public Function AddColour(ByVal nColour As Color) As GH_ColourBucket
    ' The new bucket keeps an empty rectangle until LayoutBuckets runs, and Draw skips empty
    ' rectangles, so it stays invisible until the next layout.
    Dim bucket As New GH_ColourBucket
    bucket.m_Colour = nColour
    bucket.m_State = GH_ColourBucketState.Blank

    m_buckets.Add(bucket)
    Return bucket
  End Function

  Public Sub RemoveColour(ByVal at As Integer)
    ' List.RemoveAt throws ArgumentOutOfRangeException unless at is between 0 and Count-1.
    m_buckets.RemoveAt(at)
    LayoutBuckets()
    Me.Height = DesiredHeight()
  End Sub

  Public Sub RemoveSelected()
    ' Keeps only Blank buckets, so both Selected and Active ones are dropped; building a second
    ' list avoids removing items during the For Each.
    Dim nBuckets As New List(Of GH_ColourBucket)
    For Each bucket As GH_ColourBucket In m_buckets
      If bucket.m_State = GH_ColourBucketState.Blank Then nBuckets.Add(bucket)
    Next
    m_buckets.Clear()
    m_buckets.AddRange(nBuckets)
    LayoutBuckets()
    Me.Height = DesiredHeight()
  End Sub

  Public ReadOnly Property BucketCount() As Integer
    Get
      Return m_buckets.Count
    End Get
  End Property

  Public Sub LayoutBuckets()
    ' The layout area is the client area shrunk by 2 pixels on each side, so a 100x50 client gives
    ' X=2, Y=2, width 96, height 46. It is refreshed even when there are no buckets.
    m_layoutarea = Me.ClientRectangle
    m_layoutarea.Inflate(-2, -2)

    If m_buckets.Count = 0 Then Return
    Dim r As Rectangle = FirstBucket()

    m_buckets(0).m_Bucket = r
    If m_buckets.Count = 1 Then Return

    For i As Integer = 1 To m_buckets.Count - 1
      r = NextBucket(r)
      m_buckets(i).m_Bucket = r
    Next

  End Sub

  Protected Function FirstBucket() As Rectangle
    Return New Rectangle(m_layoutarea.X, m_layoutarea.Y, 24, 24)
  End Function

  Protected Function NextBucket(ByVal b_rectangle As Rectangle) As Rectangle
    Dim r As Rectangle = b_rectangle
    ' With X=2 and Right=98, buckets fall at X=2, 26, 50 and 74. The next one would end at 122,
    ' past 98, so it wraps to X=2, Y=26, giving four per row.
    r.X += r.Width
    If r.Right > m_layoutarea.Right Then
      r.X = m_layoutarea.X
      r.Y = r.Bottom
    End If
    Return r
  End Function

  Public Function DesiredHeight() As Integer
    ' Padding is the border thickness: outer height minus client height.
    Dim padding As Integer = Me.Height - Me.ClientRectangle.Height

    If m_buckets.Count = 0 Then
      Return 8
    End If

    ' With the layout above, six buckets end on the second row at bottom 50, so a borderless
    ' control asks for 58. This reads the stored rectangles, so layout must be current.
    padding += m_buckets(m_buckets.Count - 1).m_Bucket.Bottom
    Return Math.Max(padding + 8, 8)
  End Function
#End Region

#Region " Overrides "

  ''' <summary>
  ''' Empty on purpose, with no call to the base method, so Paint event handlers are not raised.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
  End Sub

  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

    Dim c_brush As Brush = New SolidBrush(Me.BackColor)
    Dim r_area As Rectangle

    e.Graphics.FillRectangle(c_brush, Me.ClientRectangle)
    c_brush.Dispose()

    ' The shaded area spans the full width, down to 4 pixels below the last row of buckets.
    r_area = Me.ClientRectangle

    If m_buckets.Count = 0 Then
      Dim fb As Rectangle = FirstBucket()
      r_area.Height = fb.Bottom + 4
    Else
      r_area.Height = m_buckets(m_buckets.Count - 1).m_Bucket.Bottom + 4

      'Buckets 'edge' bucket.
      c_brush = New HatchBrush(HatchStyle.LargeCheckerBoard, SystemColors.Control, GH_GraphicsUtil.ScaleColour(SystemColors.Control, 1.1))
      e.Graphics.FillRectangle(c_brush, r_area)
      c_brush.Dispose()

      Dim pn As New Pen(Color.Black, 1.0#)
      pn.DashPattern = New Single() {2.0#, 1.0#}
      e.Graphics.DrawLine(pn, 0, r_area.Bottom, Me.Width, r_area.Bottom)
      pn.Dispose()
    End If


    'Draw blank and selected buckets
    Dim n_active As Integer = 0
    ' The first pass draws blank and selected buckets and counts the active ones for the second
    ' pass.
    For Each bucket As GH_ColourBucket In m_buckets
      If (bucket.m_State = GH_ColourBucketState.Active) Then
        n_active += 1
      Else
        bucket.Draw(e.Graphics)
      End If
    Next

    If (n_active > 0) Then
      ' A half-hatched veil dims everything drawn so far, and active buckets are then redrawn over
      ' it so they stand out.
      c_brush = New HatchBrush(HatchStyle.Percent50, SystemColors.Control, Color.Transparent)
      e.Graphics.FillRectangle(c_brush, r_area)
      c_brush.Dispose()

      'Draw active buckets
      For Each bucket As GH_ColourBucket In m_buckets
        If (bucket.m_State = GH_ColourBucketState.Active) Then bucket.Draw(e.Graphics)
      Next
    End If

  End Sub

  Private Sub GH_MultiColourPalette_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick

    If e.Button = Windows.Forms.MouseButtons.Left Then
      Dim bShift As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
      Dim bControl As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control

      ' A plain double-click blanks every bucket first. Shift adds to the current states, and Ctrl
      ' blanks the clicked bucket.
      If Not bControl And Not bShift Then BlankAllBuckets()
      'Find a bucket under the mouse
      For Each bucket As GH_ColourBucket In m_buckets
        ' Buckets tile without overlapping, so the first hit is the only hit.
        If bucket.m_Bucket.Contains(e.Location) Then
          If bControl Then
            bucket.m_State = GH_ColourBucketState.Blank
          Else
            bucket.m_State = GH_ColourBucketState.Active
          End If
          Exit For
        End If
      Next

      ' Repaints and raises the event even when the click misses every bucket.
      Me.Refresh()
      OnSelectionChanged()

    End If
  End Sub

  Private Sub GH_MultiColourPalette_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
    If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub
    Dim bShift As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
    Dim bControl As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
    ' While any bucket is active, single clicks change nothing. This also ignores the mouse-up
    ' that follows a double-click which has just activated a bucket.
    If Not AnyActiveBuckets() Then
      If Not bShift And Not bControl Then BlankAllBuckets()
      'Find a bucket under the mouse
      For Each bucket As GH_ColourBucket In m_buckets
        If bucket.m_Bucket.Contains(e.Location) Then
          If bControl Then
            bucket.m_State = GH_ColourBucketState.Blank
          Else
            bucket.m_State = GH_ColourBucketState.Selected
          End If
          Exit For
        End If
      Next
      Me.Refresh()
      OnSelectionChanged()
    End If
  End Sub
#End Region

#Region " Private Methods "
  Private Sub GH_MultiColourPalette_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
    ' A resize re-wraps the rows but does not change the height; callers size the control with
    ' DesiredHeight.
    LayoutBuckets()
    Me.Refresh()
  End Sub
#End Region

#Region " Protected Members "
  Protected m_layoutarea As Rectangle = Me.ClientRectangle
  Protected m_buckets As List(Of GH_ColourBucket) = New System.Collections.Generic.List(Of GH_ColourBucket)

#End Region

End Class

''' <summary>
''' A single swatch: its colour, its rectangle in palette client coordinates and its state, drawn by
''' the owning palette.
''' </summary>
Public Class GH_ColourBucket

#Region " Public Members "
  Public m_Colour As Color = Color.Black
  Public m_Bucket As Rectangle = Rectangle.Empty
  Public m_State As GH_ColourBucketState = GH_ColourBucketState.Blank
#End Region

  Public Sub Draw(ByVal g As Graphics)

    ' A bucket that has not been laid out yet is skipped.
    If m_Bucket.IsEmpty Then Exit Sub

    'Find the smaller rectangle for the colour to fill.
    Dim r As Rectangle = m_Bucket
    ' The swatch is inset 3 pixels, so a 24-pixel bucket gives an 18x18 rectangle.
    r.Inflate(-3, -3)

    'Draw the large, state rectangle first.
    If (m_State = GH_ColourBucketState.Blank) Then
      Dim state_pen As New Pen(Color.Black, 3.0#)
      g.DrawRectangle(state_pen, r)
      state_pen.Dispose()
    Else
      Dim state_pen As New Pen(Color.Black, 5.0#)
      g.DrawRectangle(state_pen, r)
      state_pen.Dispose()
    End If

    'Draw the checker pattern.
    Dim c_brush As New HatchBrush(HatchStyle.LargeCheckerBoard, Color.White, Color.LightGray)
    ' The checkerboard goes under the colour so that translucent colours show as see-through.
    g.FillRectangle(c_brush, r)
    c_brush.Dispose()

    'Draw the actual colour rectangle
    Dim s_brush As New SolidBrush(m_Colour)
    g.FillRectangle(s_brush, r)
    s_brush.Dispose()
    g.DrawRectangle(Pens.White, r)

    'Draw the corner triangles
    g.FillPolygon(Brushes.White, New Point() {New Point(r.Right, r.Bottom - 2), New Point(r.Right, r.Bottom), New Point(r.Right - 2, r.Bottom)})
    g.FillPolygon(Brushes.Black, New Point() {New Point(r.Right + 1, r.Bottom - 2), New Point(r.Right + 1, r.Bottom + 1), New Point(r.Right - 2, r.Bottom + 1)})

  End Sub

  Public Property Colour() As Color
    Get
      Return m_Colour
    End Get
    Set(ByVal Value As Color)
      m_Colour = Value
    End Set
  End Property

  Public Property Bucket() As Rectangle
    Get
      Return m_Bucket
    End Get
    Set(ByVal Value As Rectangle)
      m_Bucket = Value
    End Set
  End Property

  Public Property State() As GH_ColourBucketState
    Get
      Return m_State
    End Get
    Set(ByVal Value As GH_ColourBucketState)
      m_State = Value
    End Set
  End Property


End Class

Public Class GH_MultiColourPaletteEventArgs
  Inherits System.EventArgs
  ''' <summary>
  ''' VB creates a separate list for each name declared with As New.
  ''' </summary>
  Protected m_blank, m_selected, m_active As New List(Of GH_ColourBucket)

  Public Sub New(ByVal nBuckets As List(Of GH_ColourBucket))
    For Each bucket As GH_ColourBucket In nBuckets
      ' A state outside these three cases is not added to any list.
      Select Case bucket.m_State
        Case GH_ColourBucketState.Blank : m_blank.Add(bucket)
        Case GH_ColourBucketState.Selected : m_selected.Add(bucket)
        Case GH_ColourBucketState.Active : m_active.Add(bucket)
      End Select
    Next
  End Sub

  Public ReadOnly Property BlankBuckets() As List(Of GH_ColourBucket)
    Get
      Return m_blank
    End Get
  End Property

  Public ReadOnly Property SelectedBuckets() As List(Of GH_ColourBucket)
    Get
      Return m_selected
    End Get
  End Property

  Public ReadOnly Property ActiveBuckets() As List(Of GH_ColourBucket)
    Get
      Return m_active
    End Get
  End Property
End Class
End Namespace
