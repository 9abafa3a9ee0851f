' Lets the user drag from a GalapagosObject onto a number or generic parameter on the canvas to
' choose its fitness source. The constructor hooks a post-paint handler and Destroy removes it.
' Each mouse move hit-tests under the cursor, stores a candidate parameter and repaints. The
' handler then draws a wire from the source's fitness grip to either the cursor or the candidate.
' On mouse up, an undo record is made and the candidate's InstanceGuid is written to the source's
' Output. Escape ends the drag with no change.
Imports System.Drawing.Drawing2D

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Parameters

Public Class GalapagosFitnessLinker
  Inherits Grasshopper.GUI.Canvas.Interaction.GH_AbstractInteraction

  ''' <summary>
  ''' Last cursor position in canvas space; it stays NaN until the first mouse move, and that keeps
  ''' the paint handler from drawing anything.
  ''' </summary>
  Private m_point As PointF
  Private m_source As GalapagosObject
  ''' <summary>
  ''' The candidate is cleared on every move, so a release only links a parameter that is under the
  ''' cursor at that moment.
  ''' </summary>
  Private m_target As IGH_Param

  Public Sub New(ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent, ByVal source As GalapagosObject)
    MyBase.New(canvas, e)
    m_source = source
    m_point = New PointF(Single.NaN, Single.NaN)
    ' The matching RemoveHandler is in Destroy; without it the canvas would keep calling into a
    ' finished interaction.
    AddHandler m_Owner.CanvasPostPaintObjects, AddressOf Canvas_PostPaintObjects
  End Sub

  Public Overrides Sub Destroy()
    m_Owner.StopAutoPan()
    RemoveHandler m_Owner.CanvasPostPaintObjects, AddressOf Canvas_PostPaintObjects
    MyBase.Destroy()
  End Sub

  Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
    MyBase.RespondToMouseMove(sender, e)

    If Not m_IsActive Then Return GH_ObjectResponse.Ignore

    Dim doc As GH_Document = sender.Document
    If doc Is Nothing Then Return GH_ObjectResponse.Ignore

    m_point = e.CanvasLocation
    m_target = Nothing

    ' The body hit-test runs first. The fallback searches parameter grips within 12 units, so
    ' dropping near a grip still finds the parameter.
    Dim Attr As Kernel.IGH_Attributes = doc.FindAttribute(m_point, False)
    If Attr Is Nothing Then
      Attr = doc.FindAttributeByGrip(m_point, False, 12)
      If Attr Is Nothing Then GoTo NoTarget
    End If

    Dim obj As IGH_DocumentObject = Attr.DocObject
    ' Only number and generic parameters qualify. Those of input kind are then dropped, so
    ' floating and output parameters remain.
    If (TypeOf (obj) Is Param_Number) OrElse (TypeOf (obj) Is Param_GenericObject) Then
      m_target = DirectCast(obj, IGH_Param)
      If m_target.Kind = GH_ParamKind.input Then m_target = Nothing
    End If

NoTarget:

    ' The repaint makes the post-paint handler redraw the wire at the new position.
    sender.Refresh()
    ' Ignore keeps the interaction on the canvas until the mouse is released.
    Return GH_ObjectResponse.Ignore
  End Function

  Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
    ' The cursor is reset before the early exits, so every release path restores it.
    Instances.CursorServer.ResetCursor(sender)

    If Not m_IsActive Then Return GH_ObjectResponse.Release
    If (m_target Is Nothing) Then Return GH_ObjectResponse.Release

    ' The undo record is taken before Output changes, so undoing brings back the previous link.
    m_source.RecordUndoEvent("Fitness Target")
    m_source.Output = m_target.InstanceGuid

    Return GH_ObjectResponse.Release
  End Function

  Public Overrides Function RespondToKeyUp(ByVal sender As GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As GH_ObjectResponse
    Return GH_ObjectResponse.Ignore
  End Function

  Public Overrides Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As GH_ObjectResponse
    Select Case (e.KeyCode)
      Case Keys.Escape, Keys.Cancel
        ' Releasing here with Output untouched cancels the link.
        m_source = Nothing
        m_target = Nothing
        Instances.CursorServer.ResetCursor(sender)
        Return GH_ObjectResponse.Release
    End Select

    Return GH_ObjectResponse.Ignore
  End Function

  Private Sub Canvas_PostPaintObjects(ByVal sender As GH_Canvas)
    If Single.IsNaN(m_point.X) Then Exit Sub
    If Single.IsNaN(m_point.Y) Then Exit Sub

    Try
      sender.Graphics.SmoothingMode = SmoothingMode.HighQuality

      ' This assumes the source's attributes are GalapagosObjectAttributes; if the cast fails, the
      ' catch skips this frame's wire.
      Dim source As PointF = DirectCast(m_source.Attributes, GalapagosObjectAttributes).FitnessGrip

      ' With no candidate, the wire ends at a 2x2 rectangle at the cursor.
      Dim target As RectangleF = New RectangleF(m_point, New SizeF(2, 2))
      If (m_target IsNot Nothing) Then target = m_target.Attributes.Bounds

      Dim wire As GraphicsPath = Nothing
      ' A bare cursor or a top-level parameter gets the floating wire shape. A parameter owned by
      ' a component gets the linked shape.
      If (m_target Is Nothing) OrElse (m_target.Attributes.IsTopLevel) Then
        wire = GalapagosObjectAttributes.FloatingTargetWirePath(source, target)
      Else
        wire = GalapagosObjectAttributes.LinkedTargetWirePath(source, target)
      End If

      If (wire IsNot Nothing) Then Owner.Graphics.DrawPath(GalapagosObjectAttributes.TargetWire_Thick, wire)
    Catch ex As Exception

    End Try
  End Sub

End Class
