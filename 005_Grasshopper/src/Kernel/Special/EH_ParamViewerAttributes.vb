Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Special

  Partial Public Class EH_ParamViewerAttributes
    Inherits EH_Attributes

#Region " Data Members "
    Private m_grip_rec As Rectangle
    Protected render_box As GUI.Canvas.EH_UI_Box
    Protected path_stack As GUI.StringDisplay.EH_StringList(Of GUI.StringDisplay.EH_StringListItem)
#End Region

#Region " Constructors "
    ''' <summary>
    ''' The box starts as 200 by 100 at the origin; Layout_Internal moves it to Pivot and enforces a
    ''' minimum size.
    ''' </summary>
    Public Sub New(ByVal nOwner As EH_ParamViewer)
      If nOwner Is Nothing Then
        ASSERT(New Guid("{D5D6CA8F-12EB-4583-8236-DCF9F9B1D196}"), "ParamViewer Attributes cannot be constructed with a null-reference")
      End If

      m_Owner = nOwner
      m_boundingbox = New Rectangle(0, 0, 200, 100)
      m_contentbox = m_boundingbox
    End Sub
#End Region

#Region " Virtual Methods "
    Public Overrides Function Duplicate() As IEH_Attributes
      Dim rc As New EH_ParamViewerAttributes(Me.m_Owner)
      rc.CopyDefaultData(Me)
      Return rc
    End Function
#End Region

#Region " Properties "
    Public Overrides Property Owner() As IEH_DefinitionObject
      Get
        Return m_Owner
      End Get
      Set(ByVal value As IEH_DefinitionObject)
        If value Is Nothing Then
          ASSERT(New Guid("{03AB64B1-3C4A-4583-B3EA-ADD3891311C7}"), "Owner property of EH_ParamViewerAttributes cannot be a non-EH_ParamViewer object")
        ElseIf Not TypeOf (value) Is EH_ParamViewer Then
          ASSERT(New Guid("{03AB64B1-3C4A-4583-B3EA-ADD3891311C7}"), "Owner property of EH_ParamViewerAttributes cannot be a non-EH_ParamViewer object")
        End If
        m_Owner = value
      End Set
    End Property
    Public Overrides ReadOnly Property PathName() As String
      Get
        Return "Param Viewer"
      End Get
    End Property
#End Region

#Region " Layout Methods "
    Protected Overrides Sub Layout_Internal()
      ' The stored size is kept across layouts, so only the position follows Pivot.
      m_boundingbox.Location = Pivot
      m_boundingbox = EH_Convert.ToRectangle(m_boundingbox)
      ' The box is never smaller than 60 by 40, so a smaller stored size grows to that minimum.
      If m_boundingbox.Width < 60 Then m_boundingbox.Width = 60
      If m_boundingbox.Height < 40 Then m_boundingbox.Height = 40
      m_contentbox = m_boundingbox
    End Sub
    ''' <summary>
    ''' Dropping the cached box and string list makes the next render rebuild them against the
    ''' current bounds and source text.
    ''' </summary>
    Protected Overrides Sub ExpireLayout_Internal()
      render_box = Nothing
      path_stack = Nothing
    End Sub
    Public ReadOnly Property StringContentRec() As Rectangle
      Get
        Dim rec As Rectangle = EH_Convert.ToRectangle(Me.ContentBox)
        ' This leaves an 8 px margin on each side for the scroll bar. For example, a 200 by 100
        ' content box gives a 184 by 98 text area.
        rec.Inflate(-8, -1)
        Return rec
      End Get
    End Property
    Public ReadOnly Property ScrollBarRec() As Rectangle
      Get
        Dim rec As Rectangle = EH_Convert.ToRectangle(Me.ContentBox)
        rec.Inflate(-1, -1)
        ' This gives an 8 px strip at the right edge inside a 1 px inset. For example, with X = 0
        ' and Width = 200, the strip runs from X = 191 to 199.
        rec.X = rec.Right - 8
        rec.Width = 8
        Return rec
      End Get
    End Property
    Public ReadOnly Property ScrollGripRec() As Rectangle
      Get
        Return m_grip_rec
      End Get
    End Property
#End Region

#Region " Render Methods "
    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As GUI.Canvas.EH_Canvas)
      ' The box is built once and reused until ExpireLayout_Internal clears it.
      If render_box Is Nothing Then
        render_box = New GUI.Canvas.EH_UI_Box(m_boundingbox, GUI.Canvas.EH_Box_Palette.White, 8, 3)
        render_box.AddInputGrip(InputGrip.Y)
        render_box.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub
    Protected Overrides Sub Render_Internal(ByVal iCanvas As GUI.Canvas.EH_Canvas, ByVal iChannel As GUI.Canvas.EH_CanvasChannel)
      ' Connections go in the First channel so the wires sit beneath the box drawn in the Objects
      ' channel.
      If iChannel = GUI.Canvas.EH_CanvasChannel.First Then
        Me.RenderConnections(iCanvas.Painter, m_Owner.Sources)
      ElseIf iChannel = GUI.Canvas.EH_CanvasChannel.Objects Then
        render_box.RenderToDevice(iCanvas.Graphics, Me.Selected, False)
        If m_Owner.DisplayGraph Then
          Me.RenderTree(iCanvas)
        Else
          Me.RenderPaths(iCanvas)
        End If
      End If
    End Sub

    Protected Sub RenderPaths(ByVal iCanvas As GUI.Canvas.EH_Canvas)
      ' ClearType is used only at a zoom of exactly 1; any other zoom uses anti-aliased text.
      If iCanvas.Viewport.Zoom = 1.0F Then
        iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
      Else
        iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
      End If


      Dim toptext As String = String.Empty
      ' Zero sources and more than one source each get a fixed message; only a single source shows
      ' its topology.
      If m_Owner.SourceCount = 0 Then
        toptext = "No source parameter"
      ElseIf m_Owner.SourceCount = 1 Then
        toptext = m_Owner.Sources(0).VolatileData.TopologyDescription
      Else
        toptext = "Param viewers can only be connected to a single source!"
      End If
      ' The text is captured only when the list is built, so it stays as shown until
      ' ExpireLayout_Internal clears the cache.
      If path_stack Is Nothing Then
        path_stack = New GUI.StringDisplay.EH_StringList(Of GUI.StringDisplay.EH_StringListItem)
        path_stack.AppendItem(New GUI.StringDisplay.EH_StringListItem(toptext))
        path_stack.BuildCache(Me.StringContentRec, EH_FontServer.MonospacedSmall)
        path_stack.StackAlignment = StringAlignment.Center
      End If

      ' Clipping keeps scrolled items and the bar inside the content box; the clip must be reset
      ' afterwards for later drawing.
      iCanvas.Graphics.SetClip(Me.ContentBox)

      path_stack.RenderScrollBar(iCanvas.Graphics, Me.ScrollBarRec, m_Owner.ScrollRatio, m_grip_rec)
      path_stack.RenderItems(iCanvas.Graphics, Me.StringContentRec, m_Owner.ScrollRatio, EH_FontServer.MonospacedSmall)

      iCanvas.Graphics.ResetClip()
    End Sub
#End Region

  End Class

End Namespace
