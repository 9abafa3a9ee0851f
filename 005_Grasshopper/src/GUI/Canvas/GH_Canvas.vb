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
    Private m_regenTimer As Timer

    Public Event DocumentChanged(ByVal sender As GH_Canvas, ByVal e As GH_CanvasDocumentChangedEventArgs)
    ''' <summary>Relays of the events of the document shown on this canvas.</summary>
    Public Event Document_ObjectsAdded(ByVal sender As GH_Document, ByVal e As GH_DocObjectEventArgs)
    Public Event Document_ObjectsDeleted(ByVal sender As GH_Document, ByVal e As GH_DocObjectEventArgs)
    Public Event Document_SettingsChanged(ByVal sender As GH_Document, ByVal e As GH_DocSettingsEventArgs)
    Public Event Document_ModifiedChanged(ByVal sender As GH_Document, ByVal e As GH_DocModifiedEventArgs)
    ''' <summary>Raised when a mouse button goes down over an object of the document.</summary>
    Public Event DocumentObjectMouseDown(ByVal sender As Object, ByVal e As GH_CanvasObjectMouseDownEventArgs)



    ''' <summary>The document shown on this canvas.</summary>
    Public Property Document As GH_Document
      Get
        Return m_document
      End Get
      Set(ByVal value As GH_Document)
        If value Is m_document Then Return
        Dim old As GH_Document = m_document
        If old IsNot Nothing Then
          RemoveHandler old.ObjectsAdded, AddressOf RelayObjectsAdded
          RemoveHandler old.ObjectsDeleted, AddressOf RelayObjectsDeleted
          RemoveHandler old.SettingsChanged, AddressOf RelaySettingsChanged
          RemoveHandler old.ModifiedChanged, AddressOf RelayModifiedChanged
        End If
        m_document = value
        If value IsNot Nothing Then
          AddHandler value.ObjectsAdded, AddressOf RelayObjectsAdded
          AddHandler value.ObjectsDeleted, AddressOf RelayObjectsDeleted
          AddHandler value.SettingsChanged, AddressOf RelaySettingsChanged
          AddHandler value.ModifiedChanged, AddressOf RelayModifiedChanged
          ' Clusters edited inside since this document was last shown take up the changes.
          value.UpdateAllSubsidiaries()
        End If
        RaiseEvent DocumentChanged(Me, New GH_CanvasDocumentChangedEventArgs(old, value))
        Regen()
      End Set
    End Property

    Private Sub RelayObjectsAdded(ByVal sender As Object, ByVal e As GH_DocObjectEventArgs)
      RaiseEvent Document_ObjectsAdded(TryCast(sender, GH_Document), e)
    End Sub
    Private Sub RelayObjectsDeleted(ByVal sender As Object, ByVal e As GH_DocObjectEventArgs)
      RaiseEvent Document_ObjectsDeleted(TryCast(sender, GH_Document), e)
    End Sub
    Private Sub RelaySettingsChanged(ByVal sender As Object, ByVal e As GH_DocSettingsEventArgs)
      RaiseEvent Document_SettingsChanged(TryCast(sender, GH_Document), e)
    End Sub
    Private Sub RelayModifiedChanged(ByVal sender As Object, ByVal e As GH_DocModifiedEventArgs)
      RaiseEvent Document_ModifiedChanged(TryCast(sender, GH_Document), e)
    End Sub
    ''' <summary>Raises DocumentObjectMouseDown when an object of the document is under the mouse.</summary>
    Private Sub RaiseDocumentObjectMouseDown(ByVal e As GH_CanvasMouseEvent)
      If m_document Is Nothing Then Return
      Dim picked As GH_RelevantObjectData = m_document.RelevantObjectAtPoint(e.CanvasLocation, GH_RelevantObjectFilter.Attributes)
      If picked Is Nothing Then Return
      RaiseEvent DocumentObjectMouseDown(Me, New GH_CanvasObjectMouseDownEventArgs(Me, m_document, picked, e.WinFormsEventArgs))
    End Sub

    ''' <summary>Redraws this canvas and the views of the host document.</summary>
    Public Sub RedrawAll()
      Refresh()
      Instances.RedrawAll()
    End Sub

    Public ReadOnly Property IsDocument As Boolean
      Get
        Return m_document IsNot Nothing
      End Get
    End Property




    ''' <summary>
    ''' Gets a Graphics of this control, with the viewport projection applied when projected is set.
    ''' The caller disposes of it.
    ''' </summary>
    Public Function GetGraphicsObject(ByVal projected As Boolean) As Graphics
      Dim g As Graphics = CreateGraphics()
      If projected Then m_Viewport.ApplyProjection(g)
      Return g
    End Function

    ''' <summary>Sets the text rendering of the current surface to suit the zoom level.</summary>
    Public Sub SetSmartTextRenderingHint()
      If m_Graphics Is Nothing Then Return
      If m_Viewport.Zoom < 1.0F Then
        m_Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
      Else
        m_Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
      End If
    End Sub



    ''' <summary>Redraws the canvas after the given delay in milliseconds (none for 0 or less).</summary>
    Public Sub ScheduleRegen(ByVal delay As Integer)
      If delay <= 0 Then Return
      If m_regenTimer Is Nothing Then
        m_regenTimer = New Timer()
        AddHandler m_regenTimer.Tick, Sub(sender As Object, e As EventArgs)
                                        m_regenTimer.Stop()
                                        Regen()
                                      End Sub
      End If
      m_regenTimer.Stop()
      m_regenTimer.Interval = delay
      m_regenTimer.Start()
    End Sub



#Region "Shared state"
    Private Shared ReadOnly m_canvases As New List(Of GH_Canvas)
    Private Shared m_fadeZoom As Single = 1.0F

    ''' <summary>All canvases that exist.</summary>
    Public Shared ReadOnly Property Canvases As List(Of GH_Canvas)
      Get
        Return m_canvases
      End Get
    End Property

    ''' <summary>Set at load time when the Voronoi warning should be shown once.</summary>
    Public Shared DisplayVoronoiWarning As Boolean = False

    Public Shared ReadOnly ThumbnailWidth As Integer = 80
    Public Shared ReadOnly ThumbnailHeight As Integer = 60

    ''' <summary>A checkerboard brush for drawing behind translucent colours.</summary>
    Public Shared ReadOnly Property TransparentBackground As Brush
      Get
        Return New Drawing2D.HatchBrush(Drawing2D.HatchStyle.LargeCheckerBoard, Color.FromArgb(200, 200, 200), Color.White)
      End Get
    End Property

    ''' <summary>Opacity (0-255) of details that fade out below a zoom of 0.5.</summary>
    Public Shared ReadOnly Property ZoomFadeLow As Integer
      Get
        Return FadeAlpha(0.25F, 0.5F)
      End Get
    End Property
    ''' <summary>Opacity (0-255) of details that fade out below a zoom of 0.75.</summary>
    Public Shared ReadOnly Property ZoomFadeMedium As Integer
      Get
        Return FadeAlpha(0.5F, 0.75F)
      End Get
    End Property
    ''' <summary>Opacity (0-255) of details that fade out below a zoom of 1.5.</summary>
    Public Shared ReadOnly Property ZoomFadeHigh As Integer
      Get
        Return FadeAlpha(1.0F, 1.5F)
      End Get
    End Property
    Private Shared Function FadeAlpha(ByVal zoom0 As Single, ByVal zoom1 As Single) As Integer
      If m_fadeZoom <= zoom0 Then Return 0
      If m_fadeZoom >= zoom1 Then Return 255
      Return CInt(255 * (m_fadeZoom - zoom0) / (zoom1 - zoom0))
    End Function
#End Region

#Region "Drawing state"
    Private m_drawingMode As GH_CanvasMode = GH_CanvasMode.Draw

    ''' <summary>What the canvas draws for; attributes skip screen-only details otherwise.</summary>
    Public Property DrawingMode As GH_CanvasMode
      Get
        Return m_drawingMode
      End Get
      Set(ByVal value As GH_CanvasMode)
        m_drawingMode = value
      End Set
    End Property

    ''' <summary>Raised after the objects are drawn, with the viewport projection still applied.</summary>
    Public Event CanvasPostPaintObjects(ByVal sender As GH_Canvas)
    ''' <summary>Raised after the widgets are drawn.</summary>
    Public Event CanvasPostPaintWidgets(ByVal sender As GH_Canvas)

    ''' <summary>Whether Shift/Control/Alt change the canvas behaviour (off while a solution locks it).</summary>
    Public Property ModifiersEnabled As Boolean = True
    ''' <summary>Whether the preview boundary of the document is recorded while drawing.</summary>
    Public Property RecordPreviewBoundary As Boolean
    ''' <summary>Whether the last drawing pipeline ran without errors.</summary>
    Public Property ValidGraphics As Boolean = True

    ''' <summary>Stores a small picture of the canvas as the document thumbnail.</summary>
    Public Sub UpdateDocumentPreview()
      If m_document Is Nothing Then Return
      If ClientSize.Width < 5 OrElse ClientSize.Height < 5 Then Return
      Dim size As Size = PreviewSize
      If size.Width <= 0 OrElse size.Height <= 0 Then PreviewSize = New Size(200, 150)
      Dim preview As Bitmap = CreatePreview()
      If preview IsNot Nothing Then m_document.Thumbnail = preview
    End Sub
#End Region

#Region "Validators and auto-pan"
    Private ReadOnly m_validators As New GH_CanvasValidatorCollection()
    Private m_autoPan As GH_AutoPan

    Private m_validatorsAttached As Boolean

    Public Sub AddValidator(ByVal validator As IGH_CanvasValidator)
      If Not m_validatorsAttached Then
        m_validators.AddedToCanvas(Me)
        m_validatorsAttached = True
      End If
      m_validators.AddValidator(validator)
    End Sub

    Public Sub RemoveValidator(ByVal validator As IGH_CanvasValidator)
      m_validators.RemoveValidator(validator)
    End Sub

    ''' <summary>Starts panning the view while the cursor is near the edge of the canvas.</summary>
    Public Sub StartAutoPan()
      If m_autoPan Is Nothing Then m_autoPan = New GH_AutoPan(Me)
      m_autoPan.Enabled = True
    End Sub

    Public Sub StopAutoPan()
      If m_autoPan IsNot Nothing Then m_autoPan.Enabled = False
    End Sub
#End Region

#Region "Recent file panels"
    Private m_mruPanelsVisible As Boolean = True

    ''' <summary>Whether the recent file panels may show on this canvas.</summary>
    Public ReadOnly Property MRUPanelsVisible As Boolean
      Get
        Return m_mruPanelsVisible
      End Get
    End Property

    Public Sub ShowMRUPanels()
      m_mruPanelsVisible = True
      Regen()
    End Sub

    Public Sub HideMRUPanels()
      m_mruPanelsVisible = False
      Regen()
    End Sub
#End Region
  End Class
End Namespace
