' Opens the Grasshopper editor window inside Rhino. It refuses to run until the stored settings
' record that the license was accepted and the component server has loaded. It then creates the
' shared editor on first use and shows it. Closing the editor drops the shared instance, so the
' next run builds a new one.
#Region "Namespaces"

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports RMA.Rhino
#End Region

Namespace Grasshopper.Plugin
Public Class GH_GrasshopperCommand
    Inherits MRhinoCommand

#Region "Overrides"
    Public Overrides Function CommandUUID() As System.Guid
        Return New Guid("{CCE47239-FFD5-40ba-A086-6924FF58DBF5}")
    End Function

    Public Overrides Function EnglishCommandName() As String
        Return "Grasshopper"
    End Function

    Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result

        ' A missing setting defaults to False, so the command is refused until acceptance is
        ' recorded.
        Dim _Accepted As Boolean = Global_Proc.Settings.GetValue("License:Accepted", False)
        If Not _Accepted Then
            RhUtil.RhinoApp.Print("You cannot run any Grasshopper commands unless you agree with the terms of the license..." & lf)
            Return IRhinoCommand.result.failure
        End If

        If GH_InstanceServer.ComponentServer Is Nothing Then
            MsgBox("Component server failed to load." & lf & "The Grasshopper command will not run.", MsgBoxStyle.Exclamation, "Grasshopper Error")
            Return IRhinoCommand.result.failure
        End If

        If GH_InstanceServer.DocumentEditor Is Nothing Then

            GH_InstanceServer.DocumentEditor = New GH_DocumentEditor
            ' The handler is attached only when an editor is created, so each editor gets exactly
            ' one.
            AddHandler GH_InstanceServer.DocumentEditor.FormClosed, AddressOf EditorCloseHandler

        End If

        If GH_InstanceServer.DocumentEditor.Visible Then
            RhUtil.RhinoApp.Print("Editor is already visible" & lf)
        Else
            ' This runs every time the editor is shown, not only when it is created.
            GH_InstanceServer.EnforceInvariantCulture()

            ' A document left on the canvas is re-enabled before the window reappears.
            If GH_InstanceServer.DocumentEditor.Canvas.IsDocument Then GH_InstanceServer.DocumentEditor.Canvas.Document.Enabled = True
            GH_InstanceServer.DocumentEditor.Show(RhUtil.RhinoApp.MainWnd)
            RhUtil.RhinoApp.ActiveDoc.Regen()
        End If

        Return IRhinoCommand.result.success

    End Function

    Private Sub EditorCloseHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        ' Unhooking and clearing the shared reference lets the next run create and hook a fresh
        ' editor.
        RemoveHandler GH_InstanceServer.DocumentEditor.FormClosed, AddressOf EditorCloseHandler
        GH_InstanceServer.DocumentEditor = Nothing
    End Sub

#End Region
End Class
End Namespace
