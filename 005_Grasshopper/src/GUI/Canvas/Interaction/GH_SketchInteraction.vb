Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Canvas.Interaction

  ''' <summary>
  ''' Freehand sketching on the canvas, started from the editor's sketch button: a left-button
  ''' drag records one stroke in canvas units; releasing the button adds it to the document as a
  ''' sketch object (with an undo record) and ends the sketch, as Escape does without one.
  ''' </summary>
  Public Class GH_SketchInteraction
    Inherits GH_AbstractInteraction

    Private ReadOnly m_stroke As New List(Of PointF)

    Public Sub New(ByVal iParent As GH_Canvas)
      MyBase.New(iParent, New GH_CanvasMouseEvent(iParent.Viewport, New MouseEventArgs(MouseButtons.None, 0, 0, 0, 0)), False)
    End Sub

    ''' <summary>The points of the stroke drawn so far, in canvas units.</summary>
    Public ReadOnly Property Stroke As IList(Of PointF)
      Get
        Return m_stroke.AsReadOnly()
      End Get
    End Property

    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button <> MouseButtons.Left Then Return GH_ObjectResponse.Release
      m_stroke.Clear()
      m_stroke.Add(e.CanvasLocation)
      Return GH_ObjectResponse.Ignore
    End Function

    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button <> MouseButtons.Left OrElse m_stroke.Count = 0 Then Return GH_ObjectResponse.Ignore
      m_stroke.Add(e.CanvasLocation)
      sender.Refresh()
      Return GH_ObjectResponse.Ignore
    End Function

    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If m_stroke.Count = 0 Then Return GH_ObjectResponse.Ignore
      If e.CanvasLocation <> m_stroke(m_stroke.Count - 1) Then m_stroke.Add(e.CanvasLocation)
      If m_stroke.Count > 1 Then
        Dim markup As New Kernel.Special.GH_Markup()
        markup.CreateAttributes()
        markup.Marks.Add(New Rhino.Geometry.Polyline(m_stroke.Select(Function(p) New Rhino.Geometry.Point3d(p.X, p.Y, 0))))
        ' Pivot and bounds follow the stroke first, so the layout leaves the stroke where it was drawn.
        markup.UpdateAttributeData()
        sender.Document.AddObject(markup, False)
        sender.Document.UndoUtil.RecordAddObjectEvent("Sketch", markup)
        sender.Refresh()
      End If
      Return GH_ObjectResponse.Release
    End Function

    ''' <summary>The editor's sketch button, disabled while the sketch runs, is enabled again.</summary>
    Public Overrides Sub Destroy()
      MyBase.Destroy()
      If Instances.DocumentEditor IsNot Nothing Then Instances.DocumentEditor.FixCanvasToolbarState()
    End Sub

    Public Overrides Function RespondToKeyDown(sender As GH_Canvas, e As KeyEventArgs) As GH_ObjectResponse
      If e.KeyCode = Keys.Escape Then Return GH_ObjectResponse.Release
      Return MyBase.RespondToKeyDown(sender, e)
    End Function
  End Class

End Namespace
