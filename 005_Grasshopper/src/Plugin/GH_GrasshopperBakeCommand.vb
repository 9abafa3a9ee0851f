' Bakes Grasshopper geometry into the active Rhino document. Document or ActiveObject must be set
' before the command runs. With a document, every selected active object in it is baked with no
' attributes. With only an active object, that object is baked with attributes chosen in a dialog.
' Document wins when both are set, and both fields are cleared after a bake or when neither was
' set, so each run uses up the values set for it.
Imports RMA.Rhino
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Special
Imports Grasshopper.Plugin

Namespace Grasshopper.Plugin
Public Class GH_GrasshopperBakeCommand
    Inherits MRhinoTestCommand

    ''' <summary>
    ''' Set through Document before running; when present it takes priority over m_obj.
    ''' </summary>
    Private m_doc As GH_Document
    Private m_obj As IGH_ActiveObject

#Region "Constructors"
    Public Sub New()
        MyBase.New(False, True)
    End Sub
#End Region

#Region "Overrides"
    Public Overrides Function CommandUUID() As System.Guid
        Return New Guid("{5acdedb0-e8a0-4d74-a9db-d9333fd4ac64}")
    End Function

    Public Overrides Function EnglishCommandName() As String
        Return "GrasshopperBake"
    End Function

#End Region

#Region "Properties"

    Public Property Document() As GH_Document
        Get
            Return m_doc
        End Get
        Set(ByVal value As GH_Document)
            m_doc = value
        End Set
    End Property

    Public Property ActiveObject() As IGH_ActiveObject
        Get
            Return m_obj
        End Get
        Set(ByVal value As IGH_ActiveObject)
            m_obj = value
        End Set
    End Property

#End Region

#Region "Subs"

    Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As IRhinoCommand.result

        If Not m_doc Is Nothing Then

            For Each obj As IGH_ActiveObject In m_doc.ActiveObjects
                ' Nothing is passed for attributes, so this path shows no attribute dialog.
                If obj.Attributes.Selected Then obj.BakeGeometry(context.m_doc, Nothing)
            Next

            m_doc = Nothing
            m_obj = Nothing
            ' Regen redraws the Rhino document so the baked objects appear.
            context.m_doc.Regen()
            Return IRhinoCommand.result.success

        End If

        If Not m_obj Is Nothing Then

            Using ui As New GH_RhAttributesEditor
                ui.SetDefaultAttributes()
                GH_WindowsFormUtil.CenterFormOnCursor(ui, True)
                Dim rc As DialogResult = ui.ShowDialog
                ' Cancelling returns before the fields are cleared, so ActiveObject keeps its
                ' value.
                If rc <> DialogResult.OK Then Return IRhinoCommand.result.nothing

                ' The attributes the user confirmed in the dialog are applied to the baked
                ' geometry.
                m_obj.BakeGeometry(context.m_doc, ui.GetAttributes)
                m_doc = Nothing
                m_obj = Nothing
                context.m_doc.Regen()
                Return IRhinoCommand.result.success
            End Using

        End If

        m_doc = Nothing
        m_obj = Nothing

        RhUtil.RhinoApp.Print("Neither the document nor the active object have been set. This Bake operation was pointless." & lf)
        Return IRhinoCommand.result.failure

    End Function

#End Region

End Class
End Namespace
