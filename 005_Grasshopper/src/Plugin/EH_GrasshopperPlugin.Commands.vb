' Registers a Rhino test command named GrasshopperRegisterExtensions. Running it calls
' EH_GrasshopperPlugin.RegisterGrasshopperExtensions.
Imports RMA.Rhino
Imports RMA.OpenNURBS
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Special


Namespace Grasshopper.Plugin
    Public Class EH_RegisterExtensionsCommand
        Inherits MRhinoTestCommand

        ''' <summary>
        ''' Fixed identifier for this command; it must stay stable.
        ''' </summary>
        Public Overrides Function CommandUUID() As System.Guid
            Return New Guid("{c895a42e-4f17-425e-aee4-b40eb1e26098}")
        End Function

        Public Overrides Function EnglishCommandName() As String
            Return "GrasshopperRegisterExtensions"
        End Function

        ''' <summary>
        ''' Reports success without inspecting the outcome of the registration call.
        ''' </summary>
        Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
            EH_GrasshopperPlugin.RegisterGrasshopperExtensions()
            Return IRhinoCommand.result.success
        End Function
    End Class

End Namespace
