' Grasshopper component that outputs the NOR of two boolean inputs, which is True only when both
' are False. Grasshopper calls RegisterInputParams and RegisterOutputParams to build two inputs
' and one output, then calls SolveInstance for each set of incoming values; it reads inputs 0 and
' 1 and writes output 0. HelpDescription adds an HTML truth table to the constructor's description
' text. That table is written by hand, so it has to be kept in step with the expression in
' SolveInstance.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace BooleanOperators
    ''' <summary>
    ''' Component_NorGate offers an inverted Boolean Disjunction mechanism
    ''' in the Grasshopper canvas.
    ''' </summary>
    Public Class Component_NorGate
        Inherits GH_Component
        Public Sub New()
            ' The arguments are the name, nickname, description, tab and panel. The description
            ' string becomes Description, which HelpDescription builds on.
            MyBase.New("Gate Nor", "Nor", "Perform boolean joint denial (NOR gate).", "Math", "Boolean")
        End Sub

#Region "Parameter Management"

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' Registration order sets the indices 0 and 1 that SolveInstance reads. Since NOR is
            ' symmetric, swapping the two lines would change which wire feeds which index but not
            ' the result.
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
        ''' Component_NorGate Exposure property.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                ' Flags are combined bitwise with Or, so the component sits in the secondary
                ' section and is also marked obscure.
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property

        ''' <summary>
        ''' Component_NorGate Icon property.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_NOR
            End Get
        End Property

        ''' <summary>
        ''' Component_NorGate ComponentGuid property.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' The GUID identifies this component type in saved documents, so changing it would
                ' break the link to existing instances.
                Return New System.Guid("{548177C2-D1DB-4172-B667-BEC979E2D38B}")
            End Get
        End Property

        ''' <summary>
        ''' Provides the description together with a truth table.
        ''' </summary>
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                ' Five rows by three columns: row 0 holds the headers and rows 1 to 4 list every
                ' input pair. Result is True only in row 4, where both inputs are False.
                Dim table As Grasshopper.GUI.HTML.GH_HtmlTable = New Grasshopper.GUI.HTML.GH_HtmlTable(5, 3, True)
                table.Content(0, 0) = "Left"
                table.Content(0, 1) = "Right"
                table.Content(0, 2) = "Result"
                table.Content(1, 0) = "True"
                table.Content(1, 1) = "True"
                table.Content(1, 2) = "False"
                table.Content(2, 0) = "True"
                table.Content(2, 1) = "False"
                table.Content(2, 2) = "False"
                table.Content(3, 0) = "False"
                table.Content(3, 1) = "True"
                table.Content(3, 2) = "False"
                table.Content(4, 0) = "False"
                table.Content(4, 1) = "False"
                table.Content(4, 2) = "True"
                Return Description & " This is an inverse OR gate.<BR><BR> " + vbCrLf + table.FormatHtml
            End Get
        End Property

#End Region

#Region "Solver"

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim x As GH_Boolean = Nothing
            Dim y As GH_Boolean = Nothing

            ' If either input yields no data, the method returns before SetData, so no result is
            ' written for that solve.
            If (DA.GetData(0, x) = False) Then
                Return
            End If

            If (DA.GetData(1, y) = False) Then
                Return
            End If

            ' Example: A False and B False gives Or as False and Not as True. Any True input gives
            ' False, which matches the table.
            DA.SetData(0, Not (x.Value Or y.Value))
        End Sub

#End Region
    End Class
End Namespace
