' Lets the user drag from a GalapagosObject onto number sliders or gene list objects to edit the
' list of gene IDs held in its Inputs. Held modifier keys pick the edit: none replaces the list
' with the target, Shift adds it and Control removes it. FixCursor shows the current choice as a
' cursor on every move and key event. On mouse up the modifiers are read again and the edit is
' applied with an undo record. A post-paint handler draws a wire from the gene grip to the cursor
' or the target. Escape ends the drag without changing Inputs.
Imports System.Drawing.Drawing2D

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Special

Public Class GalapagosGenomeLinker
  Inherits Grasshopper.GUI.Canvas.Interaction.GH_AbstractInteraction

  Private m_point As PointF
  Private m_source As GalapagosObject
  Private m_target As IGH_DocumentObject

  ''' <summary>
  ''' Tracks which cursor is attached, so FixCursor calls the cursor server only when the mode
  ''' changes. It starts at Replace, the enum's zero value.
  ''' </summary>
  Private m_mode As LinkMode
  Private Enum LinkMode
    Replace
    Add
    Remove
  End Enum

  Public Sub New(ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent, ByVal source As GalapagosObject)
    MyBase.New(canvas, e)
    m_source = source
    m_point = New PointF(Single.NaN, Single.NaN)
    AddHandler m_Owner.CanvasPostPaintObjects, AddressOf Canvas_PostPaintObjects
  End Sub

  Public Overrides Sub Destroy()
    RemoveHandler m_Owner.CanvasPostPaintObjects, AddressOf Canvas_PostPaintObjects
    m_Owner.StopAutoPan()
    MyBase.Destroy()
  End Sub

  Private Sub FixCursor()
    ' The match on ModifierKeys is exact, so Shift and Control held together fall to Case Else and
    ' show Replace.
    Select Case (Control.ModifierKeys)
      Case Keys.Shift
        If (m_mode = LinkMode.Add) Then Exit Sub
        Instances.CursorServer.AttachCursor(Owner, "GH_AddGenome")
        m_mode = LinkMode.Add
      Case Keys.Control
        If (m_mode = LinkMode.Remove) Then Exit Sub
        Instances.CursorServer.AttachCursor(Owner, "GH_RemoveGenome")
        m_mode = LinkMode.Remove
      Case Else
        If (m_mode = LinkMode.Replace) Then Exit Sub
        Instances.CursorServer.AttachCursor(Owner, "GH_Genome")
        m_mode = LinkMode.Replace
    End Select
  End Sub

  Public Overrides Function RespondToMouseMove(ByVal sender As Grasshopper.GUI.Canvas.GH_Canvas, ByVal e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse
    MyBase.RespondToMouseMove(sender, e)

    FixCursor()

    If Not m_IsActive Then Return GH_ObjectResponse.Ignore

    Dim doc As GH_Document = sender.Document
    If doc Is Nothing Then Return GH_ObjectResponse.Ignore

    m_point = e.CanvasLocation
    m_target = Nothing

    ' FindObject uses a 3-unit tolerance. Anything other than a slider or a gene list leaves the
    ' target Nothing.
    Dim obj As IGH_DocumentObject = doc.FindObject(m_point, 3.0F)
    If obj IsNot Nothing Then
      If (TypeOf (obj) Is GH_NumberSlider) Then
        m_target = obj
      End If
      If (TypeOf (obj) Is GalapagosGeneListObject) Then
        m_target = obj
      End If
    End If
    sender.Refresh()

    ' Ignore keeps the interaction on the canvas until the mouse is released.
    Return GH_ObjectResponse.Ignore
  End Function

  Public Overrides Function RespondToMouseUp(ByVal sender As Grasshopper.GUI.Canvas.GH_Canvas, ByVal e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse
    Instances.CursorServer.ResetCursor(sender)

    If Not m_IsActive Then Return GH_ObjectResponse.Release
    If (m_target Is Nothing) Then Return GH_ObjectResponse.Release

    ' The modifiers held at release decide the edit; m_mode is not consulted.
    Select Case (Control.ModifierKeys)
      Case Keys.Shift
        ' Add only when the ID is absent, so Inputs holds no duplicates and no empty undo step is
        ' recorded.
        If (m_source.Inputs.Contains(m_target.InstanceGuid) = False) Then
          m_source.RecordUndoEvent("Add Gene")
          m_source.Inputs.Add(m_target.InstanceGuid)
        End If
      Case Keys.Control
        ' Remove only when present, so a missing ID records no undo step.
        If (m_source.Inputs.Contains(m_target.InstanceGuid)) Then
          m_source.RecordUndoEvent("Remove Gene")
          m_source.Inputs.Remove(m_target.InstanceGuid)
        End If
      Case Else
        ' Inputs {A} with target A would stay {A}, so the code returns with no undo record. Inputs
        ' {A, B} with target A goes on and becomes {A}.
        If (m_source.Inputs.Count = 1) Then If (m_source.IsInput(m_target.InstanceGuid)) Then Return GH_ObjectResponse.Release

        m_source.RecordUndoEvent("Set Gene")
        m_source.Inputs.Clear()
        m_source.Inputs.Add(m_target.InstanceGuid)
    End Select


    Return GH_ObjectResponse.Release
  End Function

  Public Overrides Function RespondToKeyUp(ByVal sender As Grasshopper.GUI.Canvas.GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As Grasshopper.GUI.Canvas.GH_ObjectResponse
    ' Releasing a modifier key updates the cursor at once, without waiting for a mouse move.
    FixCursor()
    Return GH_ObjectResponse.Ignore
  End Function

  Public Overrides Function RespondToKeyDown(ByVal sender As Grasshopper.GUI.Canvas.GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As Grasshopper.GUI.Canvas.GH_ObjectResponse
    Select Case (e.KeyCode)
      Case Keys.Escape, Keys.Cancel
        ' Escape drops both references and releases with Inputs unchanged.
        m_source = Nothing
        m_target = Nothing
        Instances.CursorServer.ResetCursor(sender)
        Return GH_ObjectResponse.Release
    End Select

    FixCursor()
    Return GH_ObjectResponse.Ignore
  End Function

  Private Sub Canvas_PostPaintObjects(ByVal sender As GH_Canvas)
    Try
      If Single.IsNaN(m_point.X) Then Exit Sub
      If Single.IsNaN(m_point.Y) Then Exit Sub

      sender.Graphics.SmoothingMode = SmoothingMode.HighQuality

      ' The wire starts at the source's gene grip; a failed cast is swallowed by the catch for
      ' this frame.
      Dim gene As PointF = DirectCast(m_source.Attributes, GalapagosObjectAttributes).GeneGrip

      ' With no target, the wire ends at a 2x2 rectangle at the cursor; otherwise it ends at the
      ' target's bounds.
      Dim target As RectangleF = New RectangleF(m_point, New SizeF(2, 2))

      If (m_target IsNot Nothing) Then
        target = m_target.Attributes.Bounds
        target.Inflate(0, 0)
      End If

      Dim wire As GraphicsPath = GalapagosObjectAttributes.SourceWirePath(gene, target)
      If (wire IsNot Nothing) Then Owner.Graphics.DrawPath(GalapagosObjectAttributes.SourceWire_Thick, wire)
    Catch ex As Exception

    End Try
  End Sub

End Class
