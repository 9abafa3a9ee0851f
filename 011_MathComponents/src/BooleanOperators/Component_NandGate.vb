Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace BooleanOperators
    ''' <summary>
    ''' Component_NandGate offers an inverted Boolean Conjunction mechanism
    ''' in the Grasshopper canvas.
    ''' </summary>
    Public Class Component_NandGate
        Inherits GH_Component

        ''' <summary>
        ''' Initializes a new instance of the Component_NandGate class, nested in the 
        ''' MathComponents.BooleanOperators namespace.
        ''' </summary>
        Public Sub New()
            ' "Gate Nand" appears in the Math tab, Boolean panel, with "Nand" as the canvas
            ' nickname.
            MyBase.New("Gate Nand", "Nand", "Perform boolean alternative denial (NAND gate).", "Math", "Boolean")
        End Sub

#Region "Parameter Management"

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' SolveInstance reads inputs by index, so A must stay at index 0 and B at index 1.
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
        ''' Component_NandGate Exposure property.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                ' Exposure values are flags, so secondary and obscure are combined with Or.
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property

        ''' <summary>
        ''' Component_NandGate Icon property.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_NAND
            End Get
        End Property

        ''' <summary>
        ''' Component_NandGate ComponentGuid property.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Saved definitions refer to this component type by this GUID, so it must not
                ' change.
                Return New System.Guid("{5CA5DE6B-BC71-46c4-A8F7-7F30D7040ACB}")
            End Get
        End Property

        ''' <summary>
        ''' Provides the description together with a truth table.
        ''' </summary>
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                ' Header row 0 plus four rows, one per input pair. The Result column has to match
                ' the expression in SolveInstance.
                Dim table As Grasshopper.GUI.HTML.GH_HtmlTable = New Grasshopper.GUI.HTML.GH_HtmlTable(5, 3, True)
                table.Content(0, 0) = "Left"
                table.Content(0, 1) = "Right"
                table.Content(0, 2) = "Result"
                table.Content(1, 0) = "True"
                table.Content(1, 1) = "True"
                table.Content(1, 2) = "False"
                table.Content(2, 0) = "True"
                table.Content(2, 1) = "False"
                table.Content(2, 2) = "True"
                table.Content(3, 0) = "False"
                table.Content(3, 1) = "True"
                table.Content(3, 2) = "True"
                table.Content(4, 0) = "False"
                table.Content(4, 1) = "False"
                table.Content(4, 2) = "True"
                Return Description & " This is an inverse AND gate.<BR><BR> " + vbCrLf + table.FormatHtml
            End Get
        End Property

#End Region

#Region "Solver"

        ''' <summary>
        ''' A missing A or B returns before SetData, which leaves the output empty rather than
        ''' defaulting to True.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim x As GH_Boolean = Nothing
            Dim y As GH_Boolean = Nothing

            If (DA.GetData(0, x) = False) Then
                Return
            End If

            If (DA.GetData(1, y) = False) Then
                Return
            End If

            ' This is False only when both inputs are True. True/True gives False and True/False
            ' gives True.
            DA.SetData(0, Not (x.Value And y.Value))
        End Sub

#End Region
    End Class
End Namespace
