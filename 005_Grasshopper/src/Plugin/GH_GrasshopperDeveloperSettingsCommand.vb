' Registers a Rhino command that shows the Grasshopper developer settings dialog modally over
' Rhino's main window. It reports success when the dialog closes with OK, and cancel in every
' other case.
Imports RMA.Rhino
Imports System.Runtime.InteropServices
Imports Grasshopper.GUI
Imports Grasshopper.Kernel

Namespace Grasshopper.Plugin
  #Region "misc. rhino commands"

  Public Class GH_GrasshopperDeveloperSettingsCommand
    Inherits MRhinoCommand

    Public Overrides Function CommandUUID() As System.Guid
      Return New System.Guid("{ab2d2aea-b69b-4503-9afd-754ad1c600af}")
    End Function

    Public Overrides Function EnglishCommandName() As String
      Return "GrasshopperDeveloperSettings"
    End Function

    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
      ' The Using block disposes the dialog whichever branch returns.
      Using edit As New GUI.GH_DeveloperSettings

        If (edit.ShowDialog(RhUtil.RhinoApp().MainWnd()) = DialogResult.OK) Then
          Return IRhinoCommand.result.success
        Else
          Return IRhinoCommand.result.cancel
        End If
      End Using
    End Function

  End Class

#End Region

End Namespace
