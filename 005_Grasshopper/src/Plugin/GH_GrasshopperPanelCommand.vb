' Registers a host command named GrasshopperPanel that opens the remote control panel, found by
' the GUID of the panel's class.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports RMA.Rhino
Imports RMA.UI

Namespace Grasshopper.Plugin
  Public Class GH_GrasshopperPanelCommand : Inherits MRhinoCommand
    Public Overrides Function CommandUUID() As System.Guid
      ' The same fixed Guid is returned on every call, giving the command a stable identity.
      Return New System.Guid("{25729E09-FAC9-4767-AE88-FB612DEC862B}")
    End Function
    Public Overrides Function EnglishCommandName() As String
      Return "GrasshopperPanel"
    End Function

    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
      ' Always reports success, without checking whether the panel actually appeared.
      Rhino.UI.Panels.OpenPanel(GetType(GUI.RemotePanel.RemoteControlPanel).GUID)
      Return IRhinoCommand.result.success
    End Function
  End Class
End Namespace
