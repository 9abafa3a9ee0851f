Imports System
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Imports Grasshopper.GUI.Base
Imports System.Drawing.Drawing2D
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML

Namespace BooleanOperators

    ''' <summary>
    ''' Two-input AND. If either input has no value, the solve returns without setting the output,
    ''' so missing data is never treated as False.
    ''' </summary>
    Public Class Component_AndGate
        Inherits GH_Component

#Region " Constructor & Destructor "

        ''' <summary>
        ''' The base constructor takes the name, nickname, description, category and subcategory in
        ''' that order. The nickname "And" is shared with the three-input gate, so the canvas label
        ''' alone does not tell the two apart.
        ''' </summary>
        Public Sub New()
            MyBase.New("Gate And", "And", _
                        "Perform boolean conjunction (AND gate).", _
                        "Math", "Boolean")
        End Sub

#End Region

#Region " GH_Component Methods "

        ''' <summary>
        ''' The order of registration sets the input indices, so A is index 0 and B is index 1.
        ''' These are the indices SolveInstance reads, and swapping these lines would swap which
        ''' input is read first.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_BooleanParam("A", "A", "Left hand boolean")
            pManager.Register_BooleanParam("B", "B", "Right hand boolean")
        End Sub
        ''' <summary>
        ''' This is the only output, so it is index 0, which is the index SolveInstance writes to.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_BooleanParam("Result", "R", "Resulting value")
        End Sub
        ''' <summary>
        ''' The help text starts with Description, which is the sentence passed to the constructor.
        ''' A plain-language rule follows, then the truth table rendered as HTML.
        ''' </summary>
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                ' The table has a header row plus one row for each of the four input combinations,
                ' and three columns: left, right and result.
                Dim table As New GH_HtmlTable(5, 3, True)
                ' Row 0 holds the column headings, and rows 1 to 4 follow the order TT, TF, FT,
                ' FF.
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
                table.Content(4, 2) = "False"

                ' The two BR tags put a blank line between the sentence and the table. Description
                ' comes from the constructor, so editing that string also changes this help text.
                Return Description + " Both inputs need to be True for the result to be True.<BR><BR> " + vbCrLf + _
                    table.FormatHtml()
            End Get
        End Property

#End Region

#Region " Document I/O "

        ''' <summary>
        ''' Each call handles one A item and one B item. For example, A=True and B=False give
        ''' C=False, and A=True and B=True give C=True.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            ' These objects serve as targets that GetData fills. Because the method returns
            ' whenever GetData fails, their initial state is never read.
            Dim A As New Types.GH_Boolean()
            Dim B As New Types.GH_Boolean()

            ' GetData returns False when the input has no usable item. Returning here leaves the
            ' output empty for this iteration.
            If Not (DA.GetData(Of Types.GH_Boolean)(0, A)) Then Return
            ' B is fetched only after A succeeds. If A is missing, the method returns before B is
            ' looked at.
            If Not (DA.GetData(Of Types.GH_Boolean)(1, B)) Then Return

            ' VB's And evaluates both operands. Both are already fetched, so AndAlso would give
            ' the same result.
            Dim C As Boolean = A.Value And B.Value

            ' A plain Boolean is passed here, and Grasshopper stores it as the item for output
            ' index 0.
            DA.SetData(0, C)

        End Sub

#End Region

#Region " Component Guid, Exposure and Icon "

        ''' <summary>
        ''' Primary places this gate in the first section of the Math &gt; Boolean panel, alongside
        ''' the two-input OR and the NOT gate.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                ' The bitmap is loaded from the project's embedded resources.
                Return My.Resources.Default_24x24_AND
            End Get
        End Property
        ''' <summary>
        ''' Saved documents find this component by this GUID, so changing it breaks loading of
        ''' existing files.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{28F35E12-CD50-4bce-B036-695C2A3D04DA}")
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Three-input AND. A missing value on any one input produces no output, not a False result.
    ''' </summary>
    Public Class Component_TernaryAndGate
        Inherits GH_Component

#Region " Constructor & Destructor "

        ''' <summary>
        ''' This uses the same nickname and category as the two-input AND. The name, the icon and
        ''' the third input are what set it apart.
        ''' </summary>
        Public Sub New()
            MyBase.New("Gate And Ternary", "And", _
                        "Perform ternary boolean conjunction (AND gate).", _
                        "Math", "Boolean")
        End Sub

#End Region

#Region " GH_Component Methods "

        ''' <summary>
        ''' The three inputs get indices 0, 1 and 2 in this order, and SolveInstance reads them by
        ''' those indices.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_BooleanParam("A", "A", "First boolean")
            pManager.Register_BooleanParam("B", "B", "Second boolean")
            pManager.Register_BooleanParam("C", "C", "Third boolean")

        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

            pManager.Register_BooleanParam("Result", "R", "Resulting value")

        End Sub
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                ' Unlike the two-input gate, this help text has no truth table. It gives only the
                ' one-sentence rule.
                Return Description + " All inputs need to be True for the result to be True."
            End Get
        End Property


#End Region

#Region " Document I/O "

        ''' <summary>
        ''' For example, A=True, B=True and C=False give R=False. Only True, True, True gives True.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            Dim A As New Types.GH_Boolean()
            Dim B As New Types.GH_Boolean()
            Dim C As New Types.GH_Boolean()

            ' The checks run in input order, and the first missing input ends the call with no
            ' output.
            If Not (DA.GetData(Of Types.GH_Boolean)(0, A)) Then Return
            If Not (DA.GetData(Of Types.GH_Boolean)(1, B)) Then Return
            If Not (DA.GetData(Of Types.GH_Boolean)(2, C)) Then Return

            ' True only when all three inputs are True.
            Dim R As Boolean = A.Value And B.Value And C.Value

            DA.SetData(0, R)

        End Sub

#End Region

#Region " Component Guid, Exposure and Icon "

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Shown in a lower, obscure panel position, while the two-input gates are primary.
                Return GH_Exposure.tertiary Or GH_Exposure.obscure
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                ' This is a different resource from the two-input AND, and it is the main visual
                ' difference on the canvas.
                Return My.Resources.Default_24x24_TernaryAND
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' This GUID is distinct from the two-input AND's GUID, so both components can
                ' exist in one document. As with that gate, changing it breaks loading of saved
                ' files.
                Return New Guid("{C1364962-87DD-4a6d-901A-E5B170E5EF9E}")
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Two-input OR. As with AND, a missing input produces no output rather than counting as False.
    ''' </summary>
    Public Class Component_OrGate
        Inherits GH_Component

#Region " Constructor & Destructor "

        ''' <summary>
        ''' The description and category mirror the AND gate, so both gates sit in the same Math
        ''' &gt; Boolean panel.
        ''' </summary>
        Public Sub New()
            MyBase.New("Gate Or", "Or", _
                        "Perform boolean disjunction (OR gate).", _
                        "Math", "Boolean")
        End Sub

#End Region

#Region " GH_Component Methods "

        ''' <summary>
        ''' These inputs use the same indices as the AND gate, with A at 0 and B at 1.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_BooleanParam("A", "A", "Left hand boolean")
            pManager.Register_BooleanParam("B", "B", "Right hand boolean")
        End Sub
        ''' <summary>
        ''' This is the single output at index 0.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

            pManager.Register_BooleanParam("Result", "R", "Resulting value")

        End Sub
        ''' <summary>
        ''' The table uses the same layout and row order as the AND gate's table. Only the result
        ''' column differs.
        ''' </summary>
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                Dim table As New GH_HtmlTable(5, 3, True)
                table.Content(0, 0) = "Left"
                table.Content(0, 1) = "Right"
                table.Content(0, 2) = "Result"
                table.Content(1, 0) = "True"
                table.Content(1, 1) = "True"
                table.Content(1, 2) = "True"
                table.Content(2, 0) = "True"
                table.Content(2, 1) = "False"
                ' This row and the next show that a single True input is enough for a True result.
                table.Content(2, 2) = "True"
                table.Content(3, 0) = "False"
                table.Content(3, 1) = "True"
                table.Content(3, 2) = "True"
                table.Content(4, 0) = "False"
                table.Content(4, 1) = "False"
                ' Both inputs False is the only case that yields False.
                table.Content(4, 2) = "False"

                ' The sentence is joined after Description, then two line breaks, then the table
                ' HTML.
                Return Description + " Only a single input has to be True for the result to be True.<BR><BR> " + vbCrLf + _
                    table.FormatHtml()
            End Get
        End Property

#End Region

#Region " Document I/O "

        ''' <summary>
        ''' For example, A=False and B=True give C=True, while A=False and B=False give C=False.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            Dim A As New Types.GH_Boolean()
            Dim B As New Types.GH_Boolean()

            ' A missing input ends the call even if the other input is True, so no True result is
            ' produced from a single value.
            If Not (DA.GetData(Of Types.GH_Boolean)(0, A)) Then Return
            If Not (DA.GetData(Of Types.GH_Boolean)(1, B)) Then Return

            ' VB's Or evaluates both operands, and the result matches OrElse here.
            Dim C As Boolean = A.Value Or B.Value

            ' This writes the one Boolean result to output index 0.
            DA.SetData(0, C)

        End Sub

#End Region

#Region " Component Guid, Exposure and Icon "

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Primary keeps the two-input OR in the first panel section, like the two-input
                ' AND.
                Return GH_Exposure.primary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                ' The bitmap is loaded from the embedded project resources.
                Return My.Resources.Default_24x24_OR
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{EB3C8610-85B9-4593-A366-52550E8305B7}")
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Three-input OR. A missing value on any input produces no output.
    ''' </summary>
    Public Class Component_TernaryOrGate
        Inherits GH_Component

#Region " Constructor & Destructor "

        Public Sub New()
            ' This shares the nickname "Or" with the two-input OR, so the name and icon are what
            ' set them apart.
            MyBase.New("Gate Or Ternary", "Or", _
                        "Perform ternary boolean disjunction (Or gate).", _
                        "Math", "Boolean")
        End Sub

#End Region

#Region " GH_Component Methods "

        ''' <summary>
        ''' Input indices 0, 1 and 2 follow this registration order.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_BooleanParam("A", "A", "First boolean")
            pManager.Register_BooleanParam("B", "B", "Second boolean")
            pManager.Register_BooleanParam("C", "C", "Third boolean")

        End Sub
        ''' <summary>
        ''' This class overrides no HelpDescription, unlike the ternary AND, so it adds no extra
        ''' help sentence of its own.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)

            pManager.Register_BooleanParam("Result", "R", "Resulting value")

        End Sub

#End Region

#Region " Document I/O "

        ''' <summary>
        ''' For example, A=False, B=False and C=True give R=True. Only all three False gives False.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            Dim A As New Types.GH_Boolean()
            Dim B As New Types.GH_Boolean()
            Dim C As New Types.GH_Boolean()

            ' Any missing input, checked in order from A to C, ends the call before the result is
            ' computed.
            If Not (DA.GetData(Of Types.GH_Boolean)(0, A)) Then Return
            If Not (DA.GetData(Of Types.GH_Boolean)(1, B)) Then Return
            If Not (DA.GetData(Of Types.GH_Boolean)(2, C)) Then Return

            ' False only when all three inputs are False.
            Dim R As Boolean = A.Value Or B.Value Or C.Value

            DA.SetData(0, R)

        End Sub

#End Region

#Region " Component Guid, Exposure and Icon "

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' This uses the same combined flags as the ternary AND, so the two three-input
                ' gates sit together in the lower, obscure panel position.
                Return GH_Exposure.tertiary Or GH_Exposure.obscure
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_TernaryOr
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' This GUID must stay unique and unchanged so that saved documents keep finding
                ' this component.
                Return New Guid("{55104772-8096-4ffc-A78A-30E36191ACE2}")
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Single-input NOT. With no input value, no output is set.
    ''' </summary>
    Public Class Component_NotGate
        Inherits GH_Component


#Region " Constructor & Destructor "

        Public Sub New()
            ' The NOT gate uses the same Math > Boolean category as the other gates in this
            ' namespace.
            MyBase.New("Gate Not", "Not", _
                        "Perform boolean negation (NOT gate).", _
                        "Math", "Boolean")
        End Sub

#End Region

#Region " GH_Component Methods "

        ''' <summary>
        ''' This is the only input, at index 0.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_BooleanParam("A", "A", "Boolean value")
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            ' The {A} in the description text refers to the input registered above.
            pManager.Register_BooleanParam("Result", "R", "Inverse of {A}")
        End Sub

#End Region

#Region " Document I/O "

        ''' <summary>
        ''' Each call reads one item and writes its inverse, so True gives False. With no usable
        ''' item, nothing is written.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            Dim A As New Types.GH_Boolean()

            ' Index 0 is the single input. A failed fetch returns before the negation.
            If Not (DA.GetData(Of Types.GH_Boolean)(0, A)) Then Return

            ' Not on a Boolean is a logical negation, so True gives False and False gives True.
            Dim R As Boolean = Not A.Value

            ' Writes the negated value to the only output, index 0.
            DA.SetData(0, R)

        End Sub

#End Region

#Region " Component Guid, Exposure and Icon "

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Primary places NOT alongside the two-input AND and OR in the first panel
                ' section.
                Return GH_Exposure.primary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_NOT
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Saved files locate this component by this GUID, so the value must stay fixed.
                Return New Guid("{CB2C7D3C-41B4-4c6d-A6BD-9235BD2851BB}")
            End Get
        End Property

#End Region

    End Class


End Namespace
