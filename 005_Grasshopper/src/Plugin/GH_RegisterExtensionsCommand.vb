' Rhino test command that calls the plugin's Grasshopper extension registration and returns
' success.
Imports System
Imports Microsoft.VisualBasic

Imports Grasshopper.Kernel
Imports RMA.Rhino
Imports RMA.OpenNURBS

Namespace Grasshopper.Plugin
  Public Class GH_RegisterExtensionsCommand
    Inherits MRhinoTestCommand
    Public Overrides Function CommandUUID() As Guid
      Return New Guid("{c895a42e-4f17-425e-aee4-b40eb1e26098}")
    End Function

    Public Overrides Function EnglishCommandName() As String
      Return "GrasshopperRegisterExtensions"
    End Function

    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
      ' The registration call returns nothing that is checked here, so the command reports success
      ' whatever the registration did.
      GH_GrasshopperPlugin.RegisterGrasshopperExtensions()
      Return IRhinoCommand.result.success
    End Function
  End Class
End Namespace
