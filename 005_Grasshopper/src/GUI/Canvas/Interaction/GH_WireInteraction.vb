Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas.Interaction
  ''' <summary>
  ''' Drags a wire out of a parameter grip. Released over the opposite grip of another parameter it
  ''' connects the two: a plain release replaces the sources of the input, Shift adds a source and
  ''' Control removes it.
  ''' </summary>
  Public Class GH_WireInteraction
    Inherits GH_AbstractInteraction

    Private ReadOnly m_source As IGH_Param
    Private ReadOnly m_dragFromInput As Boolean
    Private m_point As PointF

    ''' <summary>Starts a wire at the grip of param under the mouse.</summary>
    Public Sub New(ByVal owner As GH_Canvas, ByVal e As GH_CanvasMouseEvent, ByVal param As IGH_DocumentObject)
      MyBase.New(owner, e, True)
      m_source = TryCast(param, IGH_Param)
      m_point = e.CanvasLocation
      If m_source IsNot Nothing AndAlso m_source.Attributes.HasInputGrip Then
        ' The grip nearest to the mouse decides which end the wire starts from.
        Dim dIn As Single = GH_GraphicsUtil.Distance(m_source.Attributes.InputGrip, e.CanvasLocation)
        Dim dOut As Single = If(m_source.Attributes.HasOutputGrip, GH_GraphicsUtil.Distance(m_source.Attributes.OutputGrip, e.CanvasLocation), Single.MaxValue)
        m_dragFromInput = dIn <= dOut
      End If
    End Sub

    Public ReadOnly Property Source As IGH_Param
      Get
        Return m_source
      End Get
    End Property

    Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      MyBase.RespondToMouseMove(sender, e)
      If Not m_IsActive OrElse m_source Is Nothing Then Return GH_ObjectResponse.Ignore
      m_point = e.CanvasLocation
      If sender.Regen_Instantiate() Then
        sender.Regen_DrawBackGround()
        sender.Regen_DrawMiddleGround()
        sender.Regen_DrawWidgets()
        Dim anchor As PointF = If(m_dragFromInput, m_source.Attributes.InputGrip, m_source.Attributes.OutputGrip)
        Using pen As New Pen(Color.Black, 2.0F * sender.Viewport.ZoomInverse)
          pen.DashStyle = DashStyle.Dash
          sender.Graphics.SmoothingMode = SmoothingMode.HighQuality
          sender.Graphics.DrawLine(pen, anchor, m_point)
        End Using
        sender.Regen_Finalize()
      End If
      Return GH_ObjectResponse.Ignore
    End Function

    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If Not m_IsActive OrElse m_source Is Nothing OrElse sender.Document Is Nothing Then
        sender.Regen()
        Return GH_ObjectResponse.Release
      End If

      ' Wires run from an output to an input, so the other end must be the opposite kind of grip.
      Dim attr As IGH_Attributes = sender.Document.FindAttributeByGrip(e.CanvasLocation, False, Not m_dragFromInput, m_dragFromInput)
      Dim other As IGH_Param = Nothing
      If attr IsNot Nothing Then other = TryCast(attr.DocObject, IGH_Param)
      If other IsNot Nothing AndAlso other IsNot m_source Then
        Dim target As IGH_Param = If(m_dragFromInput, m_source, other)
        Dim source As IGH_Param = If(m_dragFromInput, other, m_source)
        If Control.ModifierKeys = Keys.Control Then
          target.RemoveSource(source)
        ElseIf Control.ModifierKeys = Keys.Shift Then
          If Not target.Sources.Contains(source) Then target.AddSource(source)
        Else
          target.RemoveAllSources()
          target.AddSource(source)
        End If
        target.ExpireSolution(True)
      End If
      sender.Regen()
      Return GH_ObjectResponse.Release
    End Function

    Public Overrides Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As KeyEventArgs) As GH_ObjectResponse
      If e.KeyCode = Keys.Escape Then
        sender.Regen()
        Return GH_ObjectResponse.Release
      End If
      Return GH_ObjectResponse.Ignore
    End Function
  End Class
End Namespace
