' Rhino command "GrasshopperPanel" that opens the Grasshopper dock bar, but only after a saved
' setting shows the license agreement was accepted. Otherwise it prints a notice and reports
' failure.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI

Imports RMA.Rhino
Imports RMA.UI
Imports RMA.OpenNURBS


Namespace Grasshopper.Plugin
    Public Class EH_GrasshopperPanelCommand
        Inherits MRhinoCommand

        Public Overrides Function CommandUUID() As System.Guid
            ' Rhino identifies the command by this fixed GUID, so changing it makes it a different
            ' command.
            Return New Guid("{25729E09-FAC9-4767-AE88-FB612DEC862B}")
        End Function

        Public Overrides Function EnglishCommandName() As String
            Return "GrasshopperPanel"
        End Function

        Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
            ' If the setting was never stored, the default False applies, so the command refuses
            ' to run.
            Dim bAccepted As Boolean = EH_InstanceServer.SettingsServer.GetValue("LicenseAgreementAccepted", False)
            If bAccepted = False Then
                RhUtil.RhinoApp().Print("You cannot run any Grasshopper command unless you agree with the terms of the license..." + ASSERT_Util.lf)
                Return IRhinoCommand.result.failure
            Else
                MRhinoDockBarManager.ShowDockBar(EH_RemoteCanvasDockBar.BarID(), True, False)
                Return IRhinoCommand.result.success
            End If
        End Function
    End Class
End Namespace
