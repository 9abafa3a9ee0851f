' A Grasshopper component that reads one complex number and outputs its modulus, the distance of
' that number from the origin of the complex plane. An input that cannot be read or is not valid
' produces no output.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace ComplexComponents
	Public Class Component_ComplexModulus
		Inherits GH_Component

		Public Sub New()
			MyBase.New("Complex Modulus", "CMod", "Get the modulus of a Complex number", "Math", "Util")
		End Sub

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.quarternary Or GH_Exposure.obscure
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
			Get
				Return My.Resources.Default_24x24_ComplexModulus
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{88FB33F9-F467-452b-A0E3-44BDB78A9B06}")
			End Get
		End Property

		Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
			pManager.Register_ComplexParam("Complex", "C", "Complex number to disembowel")
		End Sub

		Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
			pManager.Register_DoubleParam("Modulus", "M", "Modulus of the Complex number [C]")
		End Sub

		Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
			' Starting from NaN means a value that cannot be read leaves nothing usable, and the
			' validity check below stops invalid numbers before Modulus is taken.
			Dim C As Complex = Complex.NaN
			If Not DA.GetData(0, C) Then Return

			If Not C.IsValid Then Return

			' For 3 + 4i the modulus is sqrt(3² + 4²) = 5.
			DA.SetData(0, C.Modulus())
		End Sub
	End Class
End Namespace
