' Registers a Rhino command that opens the developer settings dialog, but only once the license
' agreement setting has been accepted.
Imports Grasshopper.GUI
Namespace Grasshopper.Plugin
Public Class EH_GrasshopperDeveloperSettingsCommand
    Inherits RMA.Rhino.MRhinoCommand

    Public Overrides Function CommandUUID() As System.Guid

        Return New Guid("{AB2D2AEA-B69B-4503-9AFD-754AD1C600AF}")

    End Function
    Public Overrides Function EnglishCommandName() As String

        Return "GrasshopperDeveloperSettings"

    End Function
    Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result

        'Check if the license is accepted.
        Dim hasAccepted As Boolean = EH_InstanceServer.SettingsServer.GetValue("LicenseAgreementAccepted", False)
        ' The flag defaults to False, so a missing setting also blocks the command.
        If Not hasAccepted Then
            RMA.Rhino.RhUtil.RhinoApp.Print("You cannot run any Grasshopper command unless you agree with the terms of the license..." & ASSERT_Util.lf)
            Return RMA.Rhino.IRhinoCommand.result.failure
        End If

        Dim nDlg As New EH_DeveloperSettings
        Dim rc As DialogResult
        ' The dialog is shown modally over Rhino's main window, so this call blocks until it
        ' closes.
        rc = nDlg.ShowDialog(RMA.Rhino.RhUtil.RhinoApp.MainWnd)
        ' Only OK counts as success; Escape or any other way of closing the dialog reports cancel.
        If rc = Windows.Forms.DialogResult.OK Then
            Return RMA.Rhino.IRhinoCommand.result.success
        Else
            Return RMA.Rhino.IRhinoCommand.result.cancel
        End If

    End Function

End Class
End Namespace
