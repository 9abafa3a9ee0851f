' Displays the icons of queued object proxies as a grid of tiles, five per row, in a form that
' trails the mouse cursor. PushProxy and PopProxy feed and drain a first-in-first-out queue capped
' at 50 entries, and every change invalidates the form. A timer keeps the form 20 pixels below and
' right of the cursor, and empties the queue when Escape is held while the cursor moves. Painting
' first sizes the form to the queue, then fills a hatched outline of the tiles and draws the icons
' over it.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel
Imports System.Collections.Generic

Namespace Grasshopper.GUI
Public Class GH_ComponentAggregateForm

#Region "Windows API calls"
    Private Declare Function GetAsyncKeyState Lib "user32" (ByVal virtualkey As Keys) As Short
#End Region

    Private Const RowLength As Integer = 5
    Private Const TileSize As Integer = 30

    Private m_proxies As New Queue(Of IGH_ObjectProxy)()

    Public Sub New()
        InitializeComponent()

        ' Double buffering, with all painting done in the Paint handler, avoids flicker when the
        ' form repaints after each resize or queue change.
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, True)
    End Sub

    Private Sub GH_ComponentAggregateForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Paint clears the surface to this colour, so every pixel outside the tile outline is
        ' rendered see-through.
        TransparencyKey = Color.FromArgb(254, 1, 253)
        IsEscapeKeyDown()
        Timer.Start()
    End Sub
    Private Sub GH_ComponentAggregateForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        Timer.Enabled = False
        Timer.Dispose()
        Timer = Nothing
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub PushProxy(ByVal proxy As IGH_ObjectProxy)
        If proxy Is Nothing Then Throw (New ArgumentNullException("proxy"))
        m_proxies.Enqueue(proxy)
        ' Once the queue holds more than 50 proxies, the oldest are dropped, so pushing a 51st
        ' discards the first one pushed.
        While m_proxies.Count > 50
            m_proxies.Dequeue()
        End While
        Invalidate()
    End Sub
    Public Function PopProxy() As IGH_ObjectProxy
        If m_proxies.Count = 0 Then Return Nothing
        Invalidate()
        ' Returns the oldest queued proxy. An empty queue yields Nothing rather than throwing.
        Return m_proxies.Dequeue()
    End Function

    Public ReadOnly Property ProxyCount() As Integer
        Get
            Return m_proxies.Count
        End Get
    End Property
    Private ReadOnly Property LayoutWidth() As Integer

        Get
            ' An empty queue still reports the width of one tile. With 3 proxies the width is
            ' 3*30+1 = 91, and with 7 it is capped at 5*30+1 = 151.
            If (m_proxies.Count = 0) Then Return 1 * TileSize + 1
            If (m_proxies.Count >= RowLength) Then Return RowLength * TileSize + 1
            Return m_proxies.Count * TileSize + 1
        End Get
    End Property
    Private ReadOnly Property LayoutHeight() As Integer
        Get
            If (m_proxies.Count <= RowLength) Then Return 1 * TileSize + 1
            Dim count As Integer = m_proxies.Count
            Dim rows As Integer = 1

            ' Counts rows by repeatedly subtracting a full row: 12 proxies go 12→7→2, giving 3
            ' rows and a height of 3*30+1 = 91.
            While (count > RowLength)
                rows += 1
                count -= RowLength
            End While

            Return rows * TileSize + 1
        End Get
    End Property

    Private Function IsEscapeKeyDown() As Boolean
        Return GetAsyncKeyState(Keys.Escape) < 0
    End Function

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer.Tick
        Dim x As Integer = Windows.Forms.Cursor.Position.X + 20
        Dim y As Integer = Windows.Forms.Cursor.Position.Y + 20

        ' Escape is only checked on ticks where the cursor has moved, so holding Escape with a
        ' still mouse leaves the queue intact.
        If (Left <> x OrElse Top <> y) Then
            SetBounds(x, y, 0, 0, BoundsSpecified.Location)

            If (IsEscapeKeyDown()) Then
                m_proxies.Clear()
                Invalidate()
            End If
        End If
    End Sub

    Private Sub GH_ComponentAggregateForm_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(TransparencyKey)
        If m_proxies.Count = 0 Then Return

        Dim w As Integer = LayoutWidth
        Dim h As Integer = LayoutHeight

        ' After a size change this pass draws nothing and invalidates again, so the tiles are
        ' drawn by the next pass at the correct size.
        If (Width <> w OrElse Height <> h) Then
            SetBounds(0, 0, w, h, BoundsSpecified.Size)
            Invalidate()
            Return
        End If

        Dim index As Integer = 0
        Dim row As Integer = 0
        Dim tiles As New List(Of Rectangle)

        ' Lays tiles out left to right in queue order, wrapping after five per row, so the oldest
        ' proxy sits at the top left.
        For Each proxy As IGH_ObjectProxy In m_proxies
            Dim x As Integer = TileSize * index
            Dim y As Integer = TileSize * row

            tiles.Add(New Rectangle(x, y, TileSize, TileSize))

            index += 1
            If (index >= RowLength) Then
                index = 0
                row += 1
            End If
        Next

        Dim outline As GraphicsPath = GH_GDI_Util.FilletBoxOutline(tiles, 1)

        If (outline IsNot Nothing) Then
            Dim b As New HatchBrush(HatchStyle.DarkUpwardDiagonal, GH_GraphicsUtil.ScaleColour(SystemColors.Control, 0.9), GH_GraphicsUtil.ScaleColour(SystemColors.Control, 0.85))
            e.Graphics.FillPath(b, outline)
            e.Graphics.DrawPath(Pens.Black, outline)
            b.Dispose()
            outline.Dispose()
        End If

        index = 0
        row = 0

        ' Repeats the same layout so each icon lands in the tile the outline was built from. The
        ' icons are drawn after the fill so they sit on top of it.
        For Each proxy As IGH_ObjectProxy In m_proxies
            Dim x As Integer = TileSize * index
            Dim y As Integer = TileSize * row

            Dim tile As New Rectangle(x, y, TileSize, TileSize)
            GH_GraphicsUtil.RenderIcon(e.Graphics, tile, proxy.Icon)

            index += 1
            If (index >= RowLength) Then
                index = 0
                row += 1
            End If
        Next
    End Sub
End Class
End Namespace
