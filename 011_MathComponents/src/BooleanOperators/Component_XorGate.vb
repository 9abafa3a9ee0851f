' Grasshopper component that outputs the exclusive OR of two boolean inputs, which is True when
' exactly one input is True. The Register methods define two boolean inputs and one boolean
' output, and Grasshopper then calls SolveInstance once for each pair of incoming values.
' SolveInstance combines inputs 0 and 1 with Xor and writes the result to output 0.
' HelpDescription adds a hand-written HTML truth table to Description, which has to match that
' expression.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace BooleanOperators
    ''' <summary>
    ''' Component_XorGate offers a Boolean Exclusive Disjunction mechanism
    ''' in the Grasshopper canvas.
    ''' </summary>
    Public Class Component_XorGate
        Inherits GH_Component
        Public Sub New()
            ' Name, nickname, description, tab and panel, in that order. The description is reused
            ' in HelpDescription.
            MyBase.New("Gate Xor", "Xor", "Perform boolean exclusive disjunction (XOR gate).", "Math", "Boolean")
        End Sub

#Region "Parameter Management"

        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' SolveInstance reads these inputs by position: A is 0 and B is 1.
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

#Region "Component Properties"

        ''' <summary>
        ''' Component_XorGate Exposure property.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                ' Only the primary flag is set here, unlike the Nand, Nor and Xnor gates, which
                ' also add the obscure flag.
                Return GH_Exposure.primary
            End Get
        End Property

        ''' <summary>
        ''' Component_XorGate Icon property.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_XOR
            End Get
        End Property

        ''' <summary>
        ''' Component_XorGate ComponentGuid property.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Saved documents refer to this component by the GUID, so it must not change.
                Return New System.Guid("{DE4A0D86-2709-4564-935A-88BF4D40AF89}")
            End Get
        End Property

        ''' <summary>
        ''' Provides the description together with a truth table.
        ''' </summary>
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                ' Header in row 0, then the four input pairs. Result is True in rows 2 and 3,
                ' where exactly one input is True.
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
                table.Content(4, 2) = "False"
                Return Description & " One and only one input must be True for the result to be True.<BR><BR> " + vbCrLf + table.FormatHtml
            End Get
        End Property
#End Region

#Region "Solver"

        Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
            Dim x As GH_Boolean = Nothing
            Dim y As GH_Boolean = Nothing

            ' Returning without SetData leaves output 0 empty when either input has no data.
            If (DA.GetData(0, x) = False) Then
                Return
            End If

            If (DA.GetData(1, y) = False) Then
                Return
            End If

            ' Xor applied to two Booleans is the logical exclusive or. Example: True and True
            ' gives False, and True and False gives True.
            DA.SetData(0, x.Value Xor y.Value)
        End Sub

#End Region

    End Class
End Namespace
