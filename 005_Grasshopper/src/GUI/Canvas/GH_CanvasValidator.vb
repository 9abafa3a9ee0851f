' Abstract base for canvas validators that permits every action by default, so a subclass
' overrides only the checks it wants to restrict. It keeps the canvas it is attached to between
' AddedToCanvas and RemovedFromCanvas. Subclasses read that canvas and its document through Canvas
' and Document. Overrides of the two attach methods must call the base so the stored canvas stays
' current.
Imports System.Drawing
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
    Public MustInherit Class GH_CanvasValidator
        Implements IGH_CanvasValidator

#Region " Fields "
        Private m_canvas As GH_Canvas
#End Region

#Region " Properties "
        ''' <summary>
        ''' Nothing before AddedToCanvas and again after RemovedFromCanvas.
        ''' </summary>
        Protected ReadOnly Property Canvas() As GH_Canvas
            Get
                Return Me.m_canvas
            End Get
        End Property

        ''' <summary>
        ''' Nothing when detached. When attached, returns the canvas's document, which can itself be
        ''' Nothing.
        ''' </summary>
        Protected ReadOnly Property Document() As GH_Document
            Get
                If (Me.m_canvas Is Nothing) Then
                    Return Nothing
                Else
                    Return Me.m_canvas.Document
                End If
            End Get
        End Property
#End Region

#Region " Canvas Events "
        ''' <summary>
        ''' Overrides call MyBase so the canvas is stored and Canvas and Document work.
        ''' </summary>
        Public Overridable Sub AddedToCanvas(canvas As GH_Canvas) Implements IGH_CanvasValidator.AddedToCanvas

            Me.m_canvas = canvas

        End Sub
        Public Overridable Sub RemovedFromCanvas(canvas As GH_Canvas) Implements IGH_CanvasValidator.RemovedFromCanvas


            Me.m_canvas = Nothing

        End Sub

#End Region

#Region " Canvas Validator Members "
        ''' <summary>
        ''' By default a validator takes part for every document. Subclasses narrow this by
        ''' comparing the id.
        ''' </summary>
        Public Overridable Function AppliesToDocument(id As Guid) As Boolean Implements IGH_CanvasValidator.AppliesToDocument

            Return True

        End Function


        ''' <summary>
        ''' This and every Can* below return True, so a subclass that leaves a check alone never
        ''' blocks that action.
        ''' </summary>
        Public Overridable Function CanAcceptObject(id As Guid) As Boolean Implements IGH_CanvasValidator.CanAcceptObject

            Return True

        End Function


        Public Overridable Function CanDeleteObject([object] As IGH_DocumentObject) As Boolean Implements IGH_CanvasValidator.CanDeleteObject

            Return True

        End Function

        Public Overridable Function CanDragObject([object] As IGH_DocumentObject, dragFromPoint As PointF) As Boolean Implements IGH_CanvasValidator.CanDragObject

            Return True

        End Function

        Public Overridable Function CanCreateObject(id As Guid, pt As PointF) As Boolean Implements IGH_CanvasValidator.CanCreateObject

            Return True

        End Function


        Public Overridable Function CanShowCanvasMenu(pt As PointF) As Boolean Implements IGH_CanvasValidator.CanShowCanvasMenu

            Return True

        End Function

        Public Overridable Function CanShowObjectMenu([object] As IGH_DocumentObject) As Boolean Implements IGH_CanvasValidator.CanShowObjectMenu

            Return True

        End Function

        Public Overridable Function CanShowComponentSearchBox(pt As PointF) As Boolean Implements IGH_CanvasValidator.CanShowComponentSearchBox

            Return True

        End Function

        Public Overridable Function CanCreateWire(source As IGH_Param, target As IGH_Param) As Boolean Implements IGH_CanvasValidator.CanCreateWire

            Return True

        End Function

        Public Overridable Function CanDeleteWire(source As IGH_Param, target As IGH_Param) As Boolean Implements IGH_CanvasValidator.CanDeleteWire

            Return True

        End Function

        Public Overridable Function CanNavigateCanvas() As Boolean Implements IGH_CanvasValidator.CanNavigateCanvas

            Return True

        End Function

#End Region

    End Class

End Namespace
