Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
  ''' <summary>
  ''' The control on which a document is shown. This part holds the document, the viewport, the
  ''' painter and the drawing surface that objects and their attributes draw on.
  ''' </summary>
  Partial Public Class GH_Canvas
    Inherits UserControl

    Private m_document As GH_Document
    Private ReadOnly m_viewport As GH_Viewport
    Private ReadOnly m_painter As GH_Painter
    Private m_graphics As Graphics
    Private m_interaction As IGH_MouseInteraction
    Private m_regenTimer As Timer

    Public Event DocumentChanged(ByVal sender As GH_Canvas, ByVal oldDocument As GH_Document, ByVal newDocument As GH_Document)

    Public Sub New()
      SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
      m_viewport = New GH_Viewport()
      m_painter = New GH_Painter(Me)
      Instances.OnCanvasCreated(Me)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
        If m_regenTimer IsNot Nothing Then m_regenTimer.Dispose()
        Instances.OnCanvasDestroyed(Me)
      End If
      MyBase.Dispose(disposing)
    End Sub

    ''' <summary>The document shown on this canvas.</summary>
    Public Property Document As GH_Document
      Get
        Return m_document
      End Get
      Set(ByVal value As GH_Document)
        If value Is m_document Then Return
        Dim old As GH_Document = m_document
        m_document = value
        RaiseEvent DocumentChanged(Me, old, value)
        Refresh()
      End Set
    End Property

    Public ReadOnly Property IsDocument As Boolean
      Get
        Return m_document IsNot Nothing
      End Get
    End Property

    Public ReadOnly Property Viewport As GH_Viewport
      Get
        Return m_viewport
      End Get
    End Property

    Public ReadOnly Property Painter As GH_Painter
      Get
        Return m_painter
      End Get
    End Property

    ''' <summary>The surface being drawn on while the canvas paints, with the viewport projection applied.</summary>
    Public ReadOnly Property Graphics As Graphics
      Get
        Return m_graphics
      End Get
    End Property

    ''' <summary>
    ''' Gets a Graphics of this control, with the viewport projection applied when projected is set.
    ''' The caller disposes of it.
    ''' </summary>
    Public Function GetGraphicsObject(ByVal projected As Boolean) As Graphics
      Dim g As Graphics = CreateGraphics()
      If projected Then m_viewport.ApplyProjection(g)
      Return g
    End Function

    ''' <summary>Sets the text rendering of the current surface to suit the zoom level.</summary>
    Public Sub SetSmartTextRenderingHint()
      If m_graphics Is Nothing Then Return
      If m_viewport.Zoom < 1.0F Then
        m_graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
      Else
        m_graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
      End If
    End Sub

    Public ReadOnly Property IsActiveInteraction As Boolean
      Get
        Return m_interaction IsNot Nothing
      End Get
    End Property

    ''' <summary>The mouse interaction in progress. Setting a new one ends the old one.</summary>
    Public Property ActiveInteraction As IGH_MouseInteraction
      Get
        Return m_interaction
      End Get
      Set(ByVal value As IGH_MouseInteraction)
        If m_interaction IsNot Nothing AndAlso m_interaction IsNot value Then m_interaction.Destroy()
        m_interaction = value
      End Set
    End Property

    ''' <summary>Redraws the canvas after the given delay in milliseconds (at once for 0 or less).</summary>
    Public Sub ScheduleRegen(ByVal delay As Integer)
      If delay <= 0 Then
        Refresh()
        Return
      End If
      If m_regenTimer Is Nothing Then
        m_regenTimer = New Timer()
        AddHandler m_regenTimer.Tick, Sub(sender As Object, e As EventArgs)
                                        m_regenTimer.Stop()
                                        Refresh()
                                      End Sub
      End If
      m_regenTimer.Stop()
      m_regenTimer.Interval = delay
      m_regenTimer.Start()
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
      MyBase.OnSizeChanged(e)
      m_viewport.Width = ClientSize.Width
      m_viewport.Height = ClientSize.Height
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
      m_graphics = e.Graphics
      Try
        m_viewport.ComputeProjection()
        m_viewport.ApplyProjection(m_graphics)
        m_painter.DrawBackground(m_viewport)
        If m_document IsNot Nothing Then
          For channel As Integer = GH_CanvasChannel.First To GH_CanvasChannel.Last
            m_painter.DrawMiddleGround(m_document, CType(channel, GH_CanvasChannel))
          Next
        End If
      Finally
        m_graphics = Nothing
      End Try
    End Sub
  End Class
End Namespace
