' Runs a Python script from the string input in Rhino's scripting runtime and outputs whatever the
' script stored in its variable i, refusing to run when Rhino's executable version is below 5.
Imports Rhino
Imports Grasshopper.Kernel

Public Class PythonComponent
	Inherits GH_Component

	Public Sub New()
		MyBase.New("Python", "pythong", "sdkbsdkbvdsf", "MAth", "Script")
	End Sub

	Public Overrides ReadOnly Property ComponentGuid As Guid
		Get
			Return New Guid("{5A144BC3-1C2C-469e-A3A9-0C3C5B68C2C6}")
		End Get
	End Property

	Public Overrides ReadOnly Property Exposure As GH_Exposure
		Get
			Return GH_Exposure.hidden
		End Get
	End Property


	Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
		pManager.Register_StringParam("code", "C", "the python code")
	End Sub

	Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
		pManager.Register_GenericParam("Result", "rc", "whatever")
	End Sub

	Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

		If RhinoApp.ExeVersion < 5 Then
			' The error is added only on the first iteration, so it appears once rather than once
			' per data item.
			If DA.Iteration = 0 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "You need Rhino5 for this!")
			Exit Sub
		End If

		Dim script As String = Nothing
		' Without a script string, no output is set for this iteration.
		If Not DA.GetData(0, script) Then Exit Sub

		' A new runtime instance is created on every solve call rather than shared between
		' iterations.
		Dim pythonInstance As Runtime.PythonScript = Runtime.PythonScript.Create()

		pythonInstance.ExecuteScript(script)
		DA.SetData(0, pythonInstance.GetVariable("i"))

	End Sub

End Class
