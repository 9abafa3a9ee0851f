' Defines a Grasshopper component that outputs the logical OR of three boolean inputs.
' SolveInstance reads the inputs at indices 0, 1 and 2, which follow the order of registration in
' RegisterInputParams, and writes a single result to output 0.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace BooleanOperators
    Public Class Component_TernaryOrGate
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Gate Or Ternary", "Or", "Perform ternary boolean disjunction (Or gate).", "Math", "Boolean")
        End Sub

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

            ' If any of the three reads fails, the method exits before SetData, so one missing
            ' input leaves the output empty even when another input is True.
            If Not DA.GetData(0, bool1) Then
                Exit Sub
            End If
            If Not DA.GetData(1, bool2) Then
                Exit Sub
            End If
            If Not DA.GetData(2, bool3) Then
                Exit Sub
            End If

            ' With inputs False, False, True the result is True; only False on all three gives
            ' False.
            DA.SetData(0, bool1.Value Or bool2.Value Or bool3.Value)
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.tertiary Or GH_Exposure.obscure
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_TernaryOr
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Differs from the AND gate's GUID, so Grasshopper can tell the two components
                ' apart.
                Return New Guid("{55104772-8096-4ffc-A78A-30E36191ACE2}")
            End Get
        End Property

    End Class
End Namespace
