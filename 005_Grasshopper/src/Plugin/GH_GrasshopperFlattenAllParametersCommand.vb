' Rhino test command that, after a confirmation, switches input parameters of the active
' Grasshopper document to flatten their data. It then prints how many it changed and starts a new
' solution.
Imports System
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports RMA.Rhino

Namespace Grasshopper.Plugin

Public Class GH_GrasshopperFlattenAllParametersCommand
	Inherits MRhinoTestCommand

	Public Overrides Function CommandUUID() As Guid
		Return New Guid("{916b5f80-8c75-4617-8b4a-a6afd214446e}")
	End Function

	Public Overrides Function EnglishCommandName() As String
		Return "GrasshopperFlattenAllParameters"
	End Function

	Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result

		' Without an active canvas and document there is nothing to change, so it returns before
		' asking the user.
		If (GH_InstanceServer.ActiveCanvas Is Nothing) Then
			RhUtil.RhinoApp.Print("No active canvas" & lf)
			Return IRhinoCommand.result.[nothing]
		End If
		If (GH_InstanceServer.ActiveCanvas.Document Is Nothing) Then
			RhUtil.RhinoApp.Print("No active document" & lf)
			Return IRhinoCommand.result.[nothing]
		End If

		Dim rc_warn As DialogResult = MessageBox.Show("Are you sure you want to flatten the entire document?", "Flatten warning", MessageBoxButtons.YesNoCancel)
		' Only Yes continues; No and Cancel both end the command without changes.
		If (rc_warn <> DialogResult.Yes) Then Return IRhinoCommand.result.[nothing]

		Dim paramCount As Integer = 0

		' Only parameters are visited. Those already flattening and output parameters are skipped,
		' so the count covers only parameters that actually changed.
		For Each at As IGH_Attributes In GH_InstanceServer.ActiveCanvas.Document.Attributes

			'Skip all non-param attributes
			If (Not (TypeOf at.DocObject Is IGH_Param)) Then
				Continue For
			End If

			Dim param As Grasshopper.Kernel.IGH_Param = CType(at.DocObject, IGH_Param)
			If (param.DataMapping = GH_DataMapping.Flatten) Then
				Continue For
			End If

			If (param.Kind = GH_ParamKind.output) Then
				Continue For
			End If

			param.DataMapping = GH_DataMapping.Flatten
			paramCount += 1
		Next

		RhUtil.RhinoApp.Print(String.Format("Flattened {0} parameters", paramCount) & lf)
		' One new solution runs after all mappings are set, not one per parameter.
		GH_InstanceServer.ActiveCanvas.Document.NewSolution(True)
		Return IRhinoCommand.result.success
	End Function

End Class

End Namespace
