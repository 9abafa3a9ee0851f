' Restricts a canvas so that only one object type can be created, and only inside an elliptical
' drop zone, until such an object is added. AddedToCanvas hooks the canvas paint and objects-added
' events and records the id of the canvas's current document. AppliesToDocument then limits the
' validator to that document. CanCreateObject checks the type and then the ellipse test in
' IsOnDropRegion. RenderRegion draws the zone, with optional text, after the canvas objects are
' painted. When a single matching object is added, ObjectsAdded runs DropDelegate and asks the
' canvas to remove this validator.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Linq
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
    Public Class GH_CanvasDropTargetValidator
        Inherits GH_CanvasValidator

#Region " Fields "

        Private _DocumentAssociation As Guid
        Private _DropRegion As RectangleF
        Private _DropID As Guid
        Private _DropText As String
        Private _DropDelegate As Action

#End Region

#Region " Constructor "

        Public Sub New()
            Me.DocumentAssociation = Guid.Empty
            Me.DropRegion = RectangleF.Empty
            Me.DropID = Guid.Empty
            Me.DropText = Nothing
        End Sub
        ''' <summary>
        ''' Stores the id of the canvas's current document. If the canvas has no document, the
        ''' association stays Guid.Empty, and AppliesToDocument then matches only an empty id.
        ''' </summary>
        Public Overrides Sub AddedToCanvas(canvas As GH_Canvas)

            MyBase.AddedToCanvas(canvas)
            AddHandler canvas.CanvasPostPaintObjects, AddressOf Me.RenderRegion
            AddHandler canvas.Document_ObjectsAdded, AddressOf Me.ObjectsAdded
            If canvas IsNot Nothing Then
                If canvas.Document IsNot Nothing Then
                    Me.DocumentAssociation = canvas.Document.DocumentID
                End If
            End If

        End Sub
        ''' <summary>
        ''' Detaches the same two handlers that AddedToCanvas attached, so no paint or added-object
        ''' callbacks arrive after removal.
        ''' </summary>
        Public Overrides Sub RemovedFromCanvas(canvas As GH_Canvas)

            MyBase.RemovedFromCanvas(canvas)
            RemoveHandler canvas.CanvasPostPaintObjects, AddressOf Me.RenderRegion
            RemoveHandler canvas.Document_ObjectsAdded, AddressOf Me.ObjectsAdded

        End Sub

#End Region

#Region " Properties "

        Private Property DocumentAssociation As Guid
            Get
                Return Me._DocumentAssociation
            End Get
            Set(value As Guid)
                Me._DocumentAssociation = value
            End Set
        End Property

        ''' <summary>
        ''' The ellipse inscribed in this rectangle is both the drawn outline and the hit area. An
        ''' empty rectangle disables drawing and makes every drop fail.
        ''' </summary>
        Public Property DropRegion As RectangleF
            Get
                Return Me._DropRegion
            End Get
            Set(value As RectangleF)
                Me._DropRegion = value
            End Set
        End Property
        ''' <summary>
        ''' Maps the point into the range -1 to 1 on both axes of DropRegion, then tests the
        ''' distance against 1. For region (0,0,100,50), point (50,25) gives r = 0 and is inside.
        ''' Point (90,45) gives rx = ry = 0.8 and r ≈ 1.13, so it is rejected even though it lies
        ''' inside the rectangle.
        ''' </summary>
        Private Function IsOnDropRegion(pt As PointF) As Boolean

            ' RectangleF.Contains is false for a zero-width or zero-height region, so the
            ' divisions below never divide by zero.
            If Me.DropRegion.Contains(pt) = False Then Return False

            Dim rx As Double = (pt.X - Me.DropRegion.X) / Me.DropRegion.Width
            Dim ry As Double = (pt.Y - Me.DropRegion.Y) / Me.DropRegion.Height

            rx *= 2.0
            ry *= 2.0

            rx -= 1
            ry -= 1

            Dim r = Math.Sqrt(rx * rx + ry * ry)
            Return (r < 1.0)

        End Function

        Public Property DropID As Guid
            Get
                Return Me._DropID
            End Get
            Set(value As Guid)
                Me._DropID = value
            End Set
        End Property

        Public Property DropText As String
            Get
                Return Me._DropText
            End Get
            Set(value As String)
                Me._DropText = value
            End Set
        End Property

        Public Property DropDelegate As Action
            Get
                Return Me._DropDelegate
            End Get
            Set(value As Action)
                Me._DropDelegate = value
            End Set
        End Property

#End Region

#Region " Canvas Validator Members "
        ''' <summary>
        ''' Compares against the id recorded in AddedToCanvas.
        ''' </summary>
        Public Overrides Function AppliesToDocument(id As Guid) As Boolean

            Return Me.DocumentAssociation = id

        End Function

        ''' <summary>
        ''' Accepts only the DropID type, so every other object type is refused while this validator
        ''' is active.
        ''' </summary>
        Public Overrides Function CanAcceptObject(id As Guid) As Boolean

            Return Me.DropID = id

        End Function

        ''' <summary>
        ''' Creation needs both the right type and a point inside the ellipse, not merely inside the
        ''' rectangle.
        ''' </summary>
        Public Overrides Function CanCreateObject(id As Guid, pt As PointF) As Boolean

            If CanAcceptObject(id) = False Then Return False

            Return Me.IsOnDropRegion(pt)

        End Function

        ''' <summary>
        ''' Dragging, deleting, the component search box and the canvas menu are all refused while
        ''' the drop is pending.
        ''' </summary>
        Public Overrides Function CanDragObject([object] As IGH_DocumentObject, dragFromPoint As PointF) As Boolean
            Return False
        End Function


        Public Overrides Function CanDeleteObject([object] As IGH_DocumentObject) As Boolean

            Return False

        End Function

        Public Overrides Function CanShowComponentSearchBox(pt As PointF) As Boolean

            Return False

        End Function

        Public Overrides Function CanShowCanvasMenu(pt As PointF) As Boolean

            Return False

        End Function

        ''' <summary>
        ''' Reacts only when exactly one object is added and its component id equals DropID. Adding
        ''' several objects at once never triggers it. The delegate runs before removal, while the
        ''' canvas is still attached.
        ''' </summary>
        Private Sub ObjectsAdded(document As GH_Document, e As GH_DocObjectEventArgs)

            If e.ObjectCount = 1 AndAlso e(0).ComponentGuid = Me.DropID Then
                If Me.DropDelegate IsNot Nothing Then Me.DropDelegate.Invoke()
                Me.Canvas.RemoveValidator(Me)
            End If

        End Sub

        ''' <summary>
        ''' With a non-empty association, draws only when the canvas shows that document. An empty
        ''' association draws on any document.
        ''' </summary>
        Private Sub RenderRegion(canvas As GH_Canvas)

            If Me.DropRegion.IsEmpty Then Return
            If Me.DocumentAssociation <> Guid.Empty Then
                Dim ghd = Me.Document
                If (ghd Is Nothing OrElse ghd.DocumentID <> Me.DocumentAssociation) Then Return
            End If

            Dim pen = New Pen(Color.DarkBlue, 5.0F)
            pen.DashPattern = {2.0F, 2.0F}
            pen.EndCap = LineCap.Round
            pen.StartCap = LineCap.Round

            ' Draws the same inscribed ellipse that IsOnDropRegion tests. The pen is disposed
            ' right after use, as is the brush below.
            canvas.Graphics.DrawEllipse(pen, Me.DropRegion)
            pen.Dispose()

            ' Text is centred in the region and skipped when null or whitespace.
            If String.IsNullOrWhiteSpace(Me.DropText) = False Then
                Dim brush = New SolidBrush(Color.DarkBlue)
                canvas.Graphics.DrawString(Me.DropText, GH_FontServer.Large, brush, Me.DropRegion, GH_TextRenderingConstants.CenterCenter)
                brush.Dispose()
            End If

        End Sub

#End Region

    End Class

End Namespace
