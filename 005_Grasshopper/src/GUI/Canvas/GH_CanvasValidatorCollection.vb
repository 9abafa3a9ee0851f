' Composite validator that holds child validators and answers each Can* query for all of them.
' Only children whose AppliesToDocument accepts the current document's id are asked. The answer is
' False as soon as one of them says False, and True when all agree or none apply. Children are
' attached to the collection's canvas when added and detached when removed. Removing the
' collection from its canvas detaches and discards every child. AddValidator does nothing until
' the collection itself is on a canvas.
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
    Friend Class GH_CanvasValidatorCollection
        Inherits GH_CanvasValidator

#Region " Fields "

        ''' <summary>
        ''' Holds no duplicates, because AddValidator checks Contains first.
        ''' </summary>
        Private ReadOnly m_validators As List(Of IGH_CanvasValidator)

#End Region

#Region " Constructor "

        Public Sub New()
            m_validators = New List(Of IGH_CanvasValidator)()
        End Sub

#End Region

#Region " Canvas Events "

        Public Overrides Sub AddedToCanvas(canvas As GH_Canvas)
            For Each v As IGH_CanvasValidator In m_validators
                v.AddedToCanvas(canvas)
            Next

            MyBase.AddedToCanvas(canvas)

        End Sub
        ''' <summary>
        ''' Each child is detached before the list is cleared, so every child gets its
        ''' RemovedFromCanvas call and a re-attached collection starts empty.
        ''' </summary>
        Public Overrides Sub RemovedFromCanvas(canvas As GH_Canvas)
            For Each v As IGH_CanvasValidator In m_validators
                v.RemovedFromCanvas(canvas)
            Next

            m_validators.Clear()
            MyBase.RemovedFromCanvas(canvas)

        End Sub

#End Region

        ''' <summary>
        ''' Silently ignores a null validator, a detached collection, and a validator already
        ''' present. On success, the child is attached to the collection's canvas, for example
        ''' hooking the drop validator's event handlers.
        ''' </summary>
        Friend Sub AddValidator(validator As IGH_CanvasValidator)
            If validator Is Nothing Then Return
            If Me.Canvas Is Nothing Then Return
            If m_validators.Contains(validator) Then
                Return
            End If

            m_validators.Add(validator)
            validator.AddedToCanvas(Me.Canvas)

        End Sub

        ''' <summary>
        ''' A validator that is not in the list is ignored, so a second removal is a no-op. Removal
        ''' detaches the child from the current canvas.
        ''' </summary>
        Friend Sub RemoveValidator(validator As IGH_CanvasValidator)
            If validator Is Nothing Then Return
            If m_validators.Contains(validator) = False Then Return

            m_validators.Remove(validator)
            validator.RemovedFromCanvas(Me.Canvas)

        End Sub

#Region " Canvas Validator Members "
        ''' <summary>
        ''' Guid.Empty when the canvas shows no document. Only children whose AppliesToDocument
        ''' accepts Guid.Empty are then consulted.
        ''' </summary>
        Private Function CurrentDocumentID() As Guid

            Dim ghd = Me.Document
            If (ghd Is Nothing) Then
                Return Guid.Empty
            Else
                Return ghd.DocumentID
            End If

        End Function
        ''' <summary>
        ''' The collection itself takes part for every document, and the filtering is done per
        ''' child.
        ''' </summary>
        Public Overrides Function AppliesToDocument(id As Guid) As Boolean

            Return True 'We apply to ALL documents, really.

        End Function

        ''' <summary>
        ''' The filter is rebuilt into a fresh list on every query, so switching the canvas's
        ''' document changes which children are asked.
        ''' </summary>
        Private Function RelevantValidators() As List(Of IGH_CanvasValidator)

            Dim id = Me.CurrentDocumentID()
            Dim rc = New List(Of IGH_CanvasValidator)()
            'Select only the validators that apply to this document.
            For Each cv In Me.m_validators
                If cv.AppliesToDocument(id) Then rc.Add(cv)
            Next

            Return rc

        End Function

        ''' <summary>
        ''' Every relevant child must agree. With two children where one refuses the id, the answer
        ''' is False. With no relevant children, it is True. The same rule holds for each query
        ''' below.
        ''' </summary>
        Public Overrides Function CanAcceptObject(id As Guid) As Boolean

            For Each cv In Me.RelevantValidators()
                If (cv.CanAcceptObject(id) = False) Then Return False
            Next
            Return True

        End Function

        Public Overrides Function CanDeleteObject([object] As IGH_DocumentObject) As Boolean

            For Each cv In Me.RelevantValidators()
                If (cv.CanDeleteObject([object]) = False) Then Return False
            Next
            Return True

        End Function

        Public Overrides Function CanCreateObject(id As Guid, pt As PointF) As Boolean

            For Each cv In Me.RelevantValidators()
                If (cv.CanCreateObject(id, pt) = False) Then Return False
            Next
            Return True

        End Function

        Public Overrides Function CanShowCanvasMenu(pt As PointF) As Boolean

            For Each cv In Me.RelevantValidators()
                If (cv.CanShowCanvasMenu(pt) = False) Then Return False
            Next
            Return True

        End Function

        Public Overrides Function CanShowObjectMenu([object] As IGH_DocumentObject) As Boolean

            For Each cv In Me.RelevantValidators()
                If (cv.CanShowObjectMenu([object]) = False) Then Return False
            Next
            Return True

        End Function

        Public Overrides Function CanShowComponentSearchBox(pt As PointF) As Boolean

            For Each cv In Me.RelevantValidators()
                If (cv.CanShowComponentSearchBox(pt) = False) Then Return False
            Next
            Return True

        End Function

        Public Overrides Function CanCreateWire(source As IGH_Param, target As IGH_Param) As Boolean

            For Each cv In Me.RelevantValidators()
                If (cv.CanCreateWire(source, target) = False) Then Return False
            Next
            Return True

        End Function

        Public Overrides Function CanDeleteWire(source As IGH_Param, target As IGH_Param) As Boolean

            For Each cv In Me.RelevantValidators()
                If (cv.CanDeleteWire(source, target) = False) Then Return False
            Next
            Return True

        End Function

        Public Overrides Function CanDragObject([object] As IGH_DocumentObject, dragFromPoint As PointF) As Boolean

            For Each cv In Me.RelevantValidators()
                If (cv.CanDragObject([object], dragFromPoint) = False) Then Return False
            Next
            Return True

        End Function

        ''' <summary>
        ''' Navigation is blocked as soon as any relevant child refuses it.
        ''' </summary>
        Public Overrides Function CanNavigateCanvas() As Boolean

            For Each cv In Me.RelevantValidators()
                If Not cv.CanNavigateCanvas() Then Return False
            Next
            Return True

        End Function

#End Region

    End Class

End Namespace
