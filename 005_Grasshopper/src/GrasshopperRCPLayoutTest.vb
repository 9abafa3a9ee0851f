' Rhino test command that opens a GH_RCP_TestForm owned by Rhino's main window.
Imports System
Imports RMA.Rhino

Namespace Grasshopper

Public Class GrasshopperRCPLayoutTest
	Inherits MRhinoTestCommand

	Public Overrides Function CommandUUID() As Guid
		Return New Guid("{d0fb95fa-e815-45db-a715-2c0dd4d98dc3}")
	End Function

	Public Overrides Function EnglishCommandName() As String
		Return "GrasshopperRCPLayoutTest"
	End Function

	Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result

		Dim form As New GH_RCP_TestForm()
		' Show is modeless, so the command reports success at once without waiting for the form to
		' close.
		form.Show(RhUtil.RhinoApp.MainWnd)

		Return IRhinoCommand.result.success

	End Function

End Class

End Namespace
