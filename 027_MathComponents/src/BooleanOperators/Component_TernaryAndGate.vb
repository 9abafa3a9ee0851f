' Defines a Grasshopper component that outputs the logical AND of three boolean inputs.
' SolveInstance reads the inputs back by the indices 0, 1 and 2, which come from the order of
' registration in RegisterInputParams, and writes one result to output 0.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace BooleanOperators
	Public Class Component_TernaryAndGate
		Inherits GH_Component

		Public Sub New()
			MyBase.New("Gate And Ternary", "And", "Perform ternary boolean conjunction (AND gate).", "Math", "Boolean")
		End Sub

		''' <summary>
		''' Registration order fixes the indices that SolveInstance passes to GetData, so reordering
		''' these lines changes which input each read returns.
		''' </summary>
		Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
			pManager.Register_BooleanParam("A", "A", "First boolean")
			pManager.Register_BooleanParam("B", "B", "Second boolean")
            pManager.Register_BooleanParam("C", "C", "Third boolean")
		End Sub

		Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
			pManager.Register_BooleanParam("Result", "R", "Resulting value")
		End Sub

		Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
			Dim bool1 As GH_Boolean = Nothing
            Dim bool2 As GH_Boolean = Nothing
            Dim bool3 As GH_Boolean = Nothing

			' If any input yields no value, the method returns before SetData, so no result is
			' written for that solve.
			If Not DA.GetData(0, bool1) Then
				Exit Sub
			End If
			If Not DA.GetData(1, bool2) Then
				Exit Sub
            End If
            If Not DA.GetData(2, bool3) Then
                Exit Sub
            End If

			' With inputs True, True, False the result is False; only True, True, True gives True.
			DA.SetData(0, bool1.Value And bool2.Value And bool3.Value)
		End Sub

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.tertiary Or GH_Exposure.obscure
			End Get
		End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_TernaryAND
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Grasshopper identifies the component by this GUID, so it must stay fixed for
                ' saved files to find it.
                Return New Guid("{C1364962-87DD-4a6d-901A-E5B170E5EF9E}")
            End Get
        End Property

        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                Return MyBase.Description + " All inputs need to be True for the result to be True."
            End Get
        End Property
    End Class
End Namespace
