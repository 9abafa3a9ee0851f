' Guides the user to draw one specific wire: every other edit on the canvas is refused, and only a
' wire from the parameter with id WireSource to the one with id WireTarget is allowed. While
' attached, it draws a dotted guide line between the two parameters after the canvas paints its
' objects. When the matching wire is attempted, it runs WireDelegate, removes itself from the
' canvas and allows the wire. It applies only to the document the canvas held when it was added.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
  Public Class GH_CanvasWireValidator
    Inherits GH_CanvasValidator

    Public Overrides Sub AddedToCanvas(ByVal canvas As GH_Canvas)
      MyBase.AddedToCanvas(canvas)

      ' RemovedFromCanvas detaches this same handler. Drawing after the objects keeps the guide on
      ' top of them.
      AddHandler canvas.CanvasPostPaintObjects, New GH_Canvas.CanvasPostPaintObjectsEventHandler(AddressOf RenderWire)

      If (canvas IsNot Nothing AndAlso canvas.Document IsNot Nothing) Then
        ' If the canvas has no document, the association stays Guid.Empty.
        Me.DocumentAssociation = canvas.Document.DocumentID
      End If
    End Sub
    Public Overrides Sub RemovedFromCanvas(ByVal canvas As GH_Canvas)
      MyBase.RemovedFromCanvas(canvas)

      RemoveHandler canvas.CanvasPostPaintObjects, New GH_Canvas.CanvasPostPaintObjectsEventHandler(AddressOf RenderWire)
    End Sub

    Private Property DocumentAssociation As Guid = Guid.Empty

#Region " Wire special "
    Public Property WireSource As Guid
    Public Property WireTarget As Guid
    Public Property WireSourceText As String = "Click"
    Public Property WireTargetText As String = "Release"
    Public Property WireMotionText As String = "Drag"
    Public Property WireDelegate As Action
#End Region

#Region " Selective overrides "
    Public Overrides Function AppliesToDocument(ByVal id As Guid) As Boolean
      Return (DocumentAssociation = id)
    End Function

    Public Overrides Function CanAcceptObject(ByVal id As Guid) As Boolean
      Return False
    End Function
    Public Overrides Function CanCreateObject(ByVal id As Guid, ByVal pt As System.Drawing.PointF) As Boolean
      Return False
    End Function

    Public Overrides Function CanDragObject(ByVal [object] As IGH_DocumentObject, ByVal dragFromPoint As System.Drawing.PointF) As Boolean
      Return False
    End Function
    Public Overrides Function CanDeleteObject(ByVal [object] As IGH_DocumentObject) As Boolean
      Return False
    End Function

    Public Overrides Function CanShowComponentSearchBox(ByVal pt As System.Drawing.PointF) As Boolean
      Return False
    End Function
    Public Overrides Function CanShowCanvasMenu(ByVal pt As System.Drawing.PointF) As Boolean
      Return False
    End Function

    Public Overrides Function CanCreateWire(ByVal source As IGH_Param, ByVal target As IGH_Param) As Boolean

      ' Both ids must match exactly, so a wire from target to source is refused.
      If (source.InstanceGuid <> WireSource) Then Return False
      If (target.InstanceGuid <> WireTarget) Then Return False

      ' The delegate runs before the validator removes itself, so it still sees this validator on
      ' the canvas.
      If (WireDelegate IsNot Nothing) Then
        WireDelegate.Invoke()
      End If

      Canvas.RemoveValidator(Me)

      Return True
    End Function
    Public Overrides Function CanDeleteWire(ByVal source As IGH_Param, ByVal target As IGH_Param) As Boolean
      Return False
    End Function
#End Region

    Private Sub RenderWire(ByVal canvas As GH_Canvas)

      Dim doc As GH_Document = canvas.Document
      If (doc Is Nothing) Then Return

      Dim sourceParam As IGH_Param = doc.FindParameter(WireSource)
      Dim targetParam As IGH_Param = doc.FindParameter(WireTarget)
      ' If either parameter is absent from the document, no guide is drawn.
      If (sourceParam Is Nothing) Then Return
      If (targetParam Is Nothing) Then Return

      Dim source As PointF = sourceParam.Attributes.OutputGrip
      Dim target As PointF = targetParam.Attributes.InputGrip

      '' Ugly hack
      target.X -= 5.0!

      ' The path leaves the source's output grip to the right and enters the target's input grip
      ' from the left.
      Dim path As Drawing2D.GraphicsPath = GH_Painter.ConnectionPath(source, target, GH_WireDirection.right, GH_WireDirection.left)
      Dim pen As Pen = New Pen(Brushes.Black, 6.0!)

      pen.StartCap = Drawing2D.LineCap.Round
      pen.EndCap = Drawing2D.LineCap.Round
      pen.DashCap = Drawing2D.DashCap.Round
      pen.LineJoin = Drawing2D.LineJoin.Round
      ' GDI+ scales dash entries by the pen width. At width 6 this gives 0.6 px dashes and 12 px
      ' gaps, and the round caps turn each dash into a dot.
      pen.DashPattern = {0.1, 2.0}

      canvas.Graphics.DrawPath(pen, path)

      ' A new pen and path are made on every paint, so both are disposed here.
      pen.Dispose()
      path.Dispose()

    End Sub
  End Class
End Namespace
