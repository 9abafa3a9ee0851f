Imports System
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Stands in for a graph object that can no longer be read. It draws a fixed-size error box with
  ''' a message, and keeps the owner's input and output grips so existing wires still attach.
  ''' </summary>
  Public Class EH_GraphMapperPlaceholderAttributes
    Inherits EH_Attributes

#Region "Members"
    Protected r_box As EH_UI_Box
#End Region

    Public Sub New(ByVal nOwner As EH_GraphMapperPlaceholder)
      If nOwner Is Nothing Then
        ASSERT(New Guid("{A5EC8235-A023-466c-87F2-BFFB14921EB0}"), _
          "Placeholder Attributes cannot be constructed with a null-reference")
      End If

      m_Owner = nOwner
      ' This is only a starting size. Layout_Internal replaces it with 200x150 at the pivot.
      m_boundingbox = New Rectangle(0, 0, 100, 100)
      m_contentbox = m_boundingbox
    End Sub

    Public Overrides Function Duplicate() As IEH_Attributes
      Dim rc As New EH_GraphMapperPlaceholderAttributes(m_Owner)
      rc.CopyDefaultData(Me)

      Return rc
    End Function

    Public Overrides Property Owner() As IEH_DefinitionObject
      Get
        Return m_Owner
      End Get
      Set(ByVal value As IEH_DefinitionObject)
        If value Is Nothing OrElse Not TypeOf value Is EH_GraphMapperPlaceholder Then
          ASSERT(New Guid("{0D6FEE3B-8E73-4a08-9ADC-AD997FB15327}"), _
            "Owner property of EH_PlaceholderAttributes cannot be a non-EH_Placeholder object")
        End If

        m_Owner = DirectCast(value, EH_GraphMapperPlaceholder)
      End Set
    End Property

    Public Overrides ReadOnly Property PathName() As String
      Get
        Return "Placeholder"
      End Get
    End Property

    Protected Overrides Sub Layout_Internal()
      ' The box is moved to the pivot and snapped with EH_Convert.ToRectangle before its size is
      ' fixed, so the size is always 200x150 at any pivot.
      m_boundingbox.Location = Pivot
      m_boundingbox = EH_Convert.ToRectangle(m_boundingbox)
      m_boundingbox.Width = 200
      m_boundingbox.Height = 150

      m_contentbox = m_boundingbox
      ' The text area is inset 5 on every side, giving 190x140 inside the 200x150 box.
      m_contentbox.Inflate(-5, -5)
    End Sub
    Protected Overrides Sub ExpireLayout_Internal()
      ' Dropping the cached box makes GenerateUIData rebuild it from the new bounding box on the
      ' next render.
      r_box = Nothing
    End Sub

    Protected Sub GenerateUIData()
      ' The box is built once and reused until the layout expires.
      If Not (r_box Is Nothing) Then Exit Sub
      r_box = New EH_UI_Box(m_boundingbox, EH_Box_Palette.Error, 15.0F, 15)
      r_box.AddInputGrip(InputGrip.Y)
      r_box.AddOutputGrip(OutputGrip.Y)
    End Sub
    Protected Overrides Sub Render_Internal(iCanvas As EH_Canvas, iChannel As EH_CanvasChannel)
      If iChannel = EH_CanvasChannel.First Then
        RenderConnections(iCanvas.Painter, m_Owner.Sources)
      ElseIf iChannel = EH_CanvasChannel.Objects Then
        GenerateUIData()
        r_box.RenderToDevice(iCanvas.Graphics, Selected, False)

        ' ClearType is used only at a zoom of exactly 1. Any scaled view falls back to
        ' anti-aliasing.
        If iCanvas.Viewport.Zoom = 1 Then
          iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
        Else
          iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
        End If

        Dim phrase As String = "Due to sweeping changes in the core of Grasshopper, we have been unable to maintain readability for Graph Mapper objects." & lf & _
          "You'll have to create a new Graph Mapper and switch it out with this placeholder." & lf & _
          lf & _
          "We apologize for the inconvenience..."
        Dim format As New StringFormat

        format.Alignment = StringAlignment.Center
        format.LineAlignment = StringAlignment.Center
        ' Text that does not fit the 190x140 content box is cut at a word boundary and ends with
        ' an ellipsis.
        format.Trimming = StringTrimming.EllipsisWord

        iCanvas.Graphics.DrawString(phrase, EH_FontServer.StandardItalic, Brushes.Black, m_contentbox, format)
      End If
    End Sub
  End Class
End Namespace
