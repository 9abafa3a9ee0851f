' Shows every open definition as a thumbnail with its project file name on a dark veil over the
' canvas, and highlights the one at m_DefIndex. Tab moves the highlight and releasing Control
' applies it. The definition list and the active definition are captured once in the constructor,
' and the key handlers and Redraw all work from that list through the shared index. Escape
' releases without switching. Releasing Control makes the highlighted definition active when it
' differs from the captured one, then regenerates the canvas.
Imports Grasshopper.Kernel
Imports Grasshopper.Plugin.EH_InstanceServer

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Canvas.Interaction
''' <summary>
''' Provides cycling through the open definitions.
''' </summary>
Public Class EH_CycleInteraction
  Inherits EH_AbstractInteraction

#Region "Members"
  Protected m_ActiveDefinition As EH_Definition = Nothing
  Protected m_Definitions As List(Of EH_Definition)

  ''' <summary>
  ''' Index into m_Definitions. IndexOf gives -1 when the active definition is not in the list, so
  ''' nothing is highlighted until the first Tab moves it to 0.
  ''' </summary>
  Protected m_DefIndex As Integer = 0
#End Region

#Region "Constructor"
  Public Sub New(ByVal iParent As EH_Canvas)
    MyBase.New(iParent, New EH_CanvasMouseEvent, True)
    m_ActiveDefinition = ActiveDefinition
    m_Definitions = DefinitionServer.Definitions
    ' The list is captured at construction, and m_DefIndex indexes into it when it is in range.
    m_DefIndex = m_Definitions.IndexOf(m_ActiveDefinition)
  End Sub
#End Region

#Region "Methods"
  Public Overrides Function RespondToKeyDown(ByVal sender As EH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As EH_ObjectResponse
    Select Case e.KeyCode
      Case Keys.Escape
        Return EH_ObjectResponse.Release
      Case Keys.Tab
        m_DefIndex += 1
        ' Wraps back to the first entry: with three definitions the index goes 0, 1, 2, then 0.
        If m_DefIndex = DefinitionServer.Count Then m_DefIndex = 0
        Me.Redraw()
        Return EH_ObjectResponse.Ignore
    End Select
  End Function
  Public Overrides Function RespondToKeyUp(ByVal sender As EH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As EH_ObjectResponse
    Select Case e.KeyCode
      Case Keys.Control, Keys.ControlKey
        ' The range check means an index of -1 changes nothing, and the identity test skips
        ' reassigning the definition that is already active.
        If m_DefIndex >= 0 AndAlso m_DefIndex < m_Definitions.Count AndAlso Not m_ActiveDefinition Is m_Definitions(m_DefIndex) Then DefinitionServer.ActiveDefinition = m_Definitions(m_DefIndex)
        sender.Regen()
        Return (EH_ObjectResponse.Release)
      Case Else
        'Do nothing
        Return EH_ObjectResponse.Ignore
    End Select
  End Function

  Protected Sub Redraw()
    m_Owner.Regen_Instantiate()
    m_Owner.Regen_DrawBackGround()
    m_Owner.Regen_DrawMiddleGround()
    m_Owner.Regen_DrawWidgets()

    m_Owner.Graphics.SmoothingMode = SmoothingMode.None

    Dim VisibleRegion As RectangleF = m_Owner.Viewport.VisibleRegion()
    VisibleRegion.Inflate(2.0F, 2.0F)
    Dim bgBrush As New SolidBrush(Color.FromArgb(200, 0, 0, 50))
    m_Owner.Graphics.FillRectangle(bgBrush, VisibleRegion)
    bgBrush.Dispose()

    Dim x As Integer = 32
    Dim y As Integer = 32
    Dim sFormat As New StringFormat
    sFormat.Trimming = StringTrimming.EllipsisCharacter
    sFormat.Alignment = StringAlignment.Center
    sFormat.LineAlignment = StringAlignment.Center

    ' Tiles start at (32, 32) and advance right by the preview width plus 32. Once x passes the
    ' viewport width minus 180, a new row starts 32 below the preview bottom, which is where the
    ' 32-high name strip ends.
    For i As Integer = 0 To m_Definitions.Count - 1
      Dim pBounds As Rectangle = New Rectangle(New Point(x, y), EH_Canvas.PreviewSize)
      Dim tBounds As Rectangle = pBounds
      tBounds.Y = tBounds.Bottom
      tBounds.Height = 32
      If i = m_DefIndex Then
        m_Owner.Graphics.FillRectangle(Brushes.DarkRed, pBounds)
        m_Owner.Graphics.FillRectangle(Brushes.DarkRed, tBounds)
      End If

      Dim thumbImage As Bitmap = m_Definitions(i).Thumbnail
      If thumbImage Is Nothing Then thumbImage = My.Resources.GH_Unknown_32
      ' Centres the image in the preview box: for a box from 32 to 132 and a 32-wide image, x = 82
      ' - 16 = 66.
      m_Owner.Graphics.DrawImage(thumbImage, Convert.ToInt32(0.5 * (pBounds.Left + pBounds.Right) - 0.5 * thumbImage.Width), Convert.ToInt32(0.5 * (pBounds.Top + pBounds.Bottom) - 0.5 * thumbImage.Height), thumbImage.Width, thumbImage.Height)
      m_Owner.Graphics.DrawString(m_Definitions(i).Properties.ProjectFileName, EH_FontServer.StandardItalic, Brushes.White, tBounds, sFormat)

      x = pBounds.Right + 32
      If x > m_Owner.Viewport.Width - 180 Then x = 32 : y = pBounds.Bottom + 32

    Next i
    sFormat.Dispose()
    m_Owner.Regen_Finalize()
  End Sub
#End Region

End Class
End Namespace
