Option Explicit On

Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.Plugin
Imports Grasshopper.Special
Imports System.Windows.Forms
Namespace Grasshopper.Plugin
''' <summary>
''' Rhino command that asks for confirmation and, on Yes, calls EH_InstanceServer.UnloadAllObjects;
''' it keeps no state, so every run asks again.
''' </summary>
Public Class EH_GrasshopperUnloadPluginCommand
    Inherits RMA.Rhino.MRhinoCommand

    ''' <summary>
    ''' A fixed GUID gives the command the same identity in every session; a new value would
    ''' register it as a different command.
    ''' </summary>
    Public Overrides Function CommandUUID() As System.Guid
        Return New Guid("{fc760140-ef99-42da-b2b4-2cdff7a4c8c4}")
    End Function

    ''' <summary>
    ''' The name typed at the Rhino command line to start this command.
    ''' </summary>
    Public Overrides Function EnglishCommandName() As String
        Return "GrasshopperUnloadPlugin"
    End Function

    Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result
        Dim message As String = "... you want to unload all Grasshopper caches?" & ASSERT_Util.lf & _
                                "This feature is only useful for Component developers who " & ASSERT_Util.lf & _
                                "wish to recompile a library without restarting Rhino."
        ' Cancel is the default button, so Enter does nothing. Only an explicit Yes unloads. No
        ' and Cancel both return result.nothing. The text continues the caption "Are you sure
        ' ...".
        Dim res As DialogResult = MessageBox.Show(message, "Are you sure ...", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)

        If res = System.Windows.Forms.DialogResult.Yes Then
            ' The unload runs before success is returned, so if it throws, the command never
            ' reports success.
            EH_InstanceServer.UnloadAllObjects()
            Return RMA.Rhino.IRhinoCommand.result.success
        Else
            Return RMA.Rhino.IRhinoCommand.result.nothing
        End If

    End Function

End Class
End Namespace
