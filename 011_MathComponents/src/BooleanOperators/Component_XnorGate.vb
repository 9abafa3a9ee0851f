' Grasshopper component that outputs the XNOR of two boolean inputs, which is True exactly when
' both inputs hold the same value. Grasshopper builds two boolean inputs and one boolean output
' from the Register methods, then runs SolveInstance for each pair of values; it compares input 0
' with input 1 and writes output 0. HelpDescription adds a text note and an HTML truth table to
' Description. That table is written by hand and must agree with the comparison in SolveInstance.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace BooleanOperators
    ''' <summary>
    ''' Component_XnorGate offers an inverted Boolean Exclusive Disjunction mechanism
    ''' in the Grasshopper canvas.
    ''' </summary>
    Public Class Component_XnorGate
        Inherits GH_Component
        Public Sub New()
            ' The description passed here is what HelpDescription later reads back through
            ' Description.
            MyBase.New("Gate Xnor", "Xnor", "Perform boolean biconditional (XNOR gate).", "Math", "Boolean")
        End Sub

#Region "Parameter Management"

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' Indices 0 and 1 in SolveInstance follow this registration order. The comparison is
            ' symmetric, so the order affects only wiring, not the result.
            pManager.Register_BooleanParam("A", "A", "Left hand boolean")
            pManager.Register_BooleanParam("B", "B", "Right hand boolean")
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.Register_BooleanParam("Result", "R", "Resulting value")
        End Sub

#End Region

#Region "Boolean Properties"

        ''' <summary>
        ''' Component_XnorGate Exposure property.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                ' The primary and obscure flags are joined bitwise into one exposure value.
                Return GH_Exposure.primary Or GH_Exposure.obscure
            End Get
        End Property

        ''' <summary>
        ''' Component_XnorGate Icon property.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_XNOR
            End Get
        End Property

        ''' <summary>
        ''' Component_XnorGate ComponentGuid property.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' This GUID must stay fixed, because saved documents locate the component by it.
                Return New System.Guid("{B6AEDCAC-BF43-42d4-899E-D763612F834D}")
            End Get
        End Property

        ''' <summary>
        ''' Provides the description together with a truth table.
        ''' </summary>
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                ' Row 0 is the header and rows 1 to 4 cover all four input pairs. Result is True
                ' in rows 1 and 4, where Left equals Right.
                Dim table As Grasshopper.GUI.HTML.GH_HtmlTable = New Grasshopper.GUI.HTML.GH_HtmlTable(5, 3, True)
                table.Content(0, 0) = "Left"
                table.Content(0, 1) = "Right"
                table.Content(0, 2) = "Result"
                table.Content(1, 0) = "True"
                table.Content(1, 1) = "True"
                table.Content(1, 2) = "True"
                table.Content(2, 0) = "True"
                table.Content(2, 1) = "False"
                table.Content(2, 2) = "False"
                table.Content(3, 0) = "False"
                table.Content(3, 1) = "True"
                table.Content(3, 2) = "False"
                table.Content(4, 0) = "False"
                table.Content(4, 1) = "False"
                table.Content(4, 2) = "True"
                Return Description & " Both inputs must be identical for the result to be True. Xnor is an inverse XOR gate.<BR><BR> " + vbCrLf + table.FormatHtml
            End Get
        End Property

#End Region

#Region "Solver"

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim x As GH_Boolean = Nothing
            Dim y As GH_Boolean = Nothing

            ' A missing input ends the solve early, so output 0 gets no value for that iteration.
            If (DA.GetData(0, x) = False) Then
                Return
            End If

            If (DA.GetData(1, y) = False) Then
                Return
            End If

            ' The = between two Booleans already gives a Boolean, so Convert.ToBoolean returns it
            ' unchanged. Example: True and False compare unequal and give False, while False and
            ' False give True.
            DA.SetData(0, Convert.ToBoolean(x.Value = y.Value))
        End Sub

#End Region

    End Class
End Namespace
