Imports System.Math
Imports System.Linq
Imports Grasshopper.Kernel
Imports Grasshopper.kernel.Types
Imports Rhino.Geometry
Imports MathComponents.UtilComponents


Namespace ComplexComponents

''' <summary>
''' This class represents an abstract Grasshopper component which wraps
''' an operator or a function.  For example: a class can inherit from
''' this class and make a simply ADD operator component, or an Exp(x) 
''' function component.  The main difference between the Operator
''' and Function components lies in the number of Input parameters and
''' how the parameters are laid out in the component.  Operators have
''' 2 inputs laid out as underneath:
''' 
''' A_______
'''        |
'''        |----> Result
''' B_______|
''' 
''' Whereas functions have 1 input (or more) laid out as underneath:
'''       _______
''' x____|       |
'''      |       |----> y
'''      |_______|
''' 
''' </summary>
''' <remarks></remarks>
Public MustInherit Class AbstractComplexOperator
    Inherits GH_Component

#Region "Constructors"

    ''' <summary>
    ''' Passes the name, abbreviation, description, category and subcategory straight to
    ''' GH_Component. Each subclass supplies its own text.
    ''' </summary>
    Public Sub New(ByVal iName As String, _
                   ByVal iAbbreviation As String, _
                   ByVal iDescription As String, _
                   ByVal sCategory As String, _
                   ByVal sSubCategory As String)
        MyBase.New(iName, iAbbreviation, iDescription, sCategory, sSubCategory)

    End Sub

#End Region

#Region "MSC Inherited methods"

    ''' <summary>
    ''' Every operator gets exactly two complex inputs, A at index 0 and B at index 1, plus one
    ''' output. Subclasses therefore register no parameters of their own, and PerformOperation
    ''' receives its operands in that order.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_ComplexParam("First number", "A", "First number")
        pManager.Register_ComplexParam("Second number", "B", "Second number")

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_ComplexParam("Result", "R", "Result")

    End Sub

    ''' <summary>
    ''' Runs once for each pair of inputs. Both must be read and report valid before
    ''' PerformOperation is called, so an implementation never sees a missing or invalid operand.
    ''' When either fails, the result output stays empty for that solve.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'some vars for inpur numbers
        Dim A As Complex = New Complex()
        Dim B As Complex = New Complex()

        'recover the input values from the Grasshopper Input
        If Not DA.GetData(0, A) Then Return
        If Not DA.GetData(1, B) Then Return

        ' Validity is checked only after both inputs have been read. A failure on either one skips
        ' the operation entirely.
        If Not A.IsValid Then Return
        If Not B.IsValid Then Return

        'perform the operation
        Dim R As Complex = PerformOperation(A, B)

        'output the number
        DA.SetData(0, R)

    End Sub

#End Region

#Region "abstract methods and props"

    ''' <summary>
    ''' Concrete implementations of this class should implement this
    ''' method to define precisely what operation is being actualised 
    ''' by this class.
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="B"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected MustOverride Function PerformOperation(ByVal A As Complex, _
                                                     ByVal B As Complex) As Complex

    ''' <summary>
    ''' Gets the Bitmap to display in the toolbar
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides MustOverride ReadOnly Property Icon() As System.Drawing.Bitmap

    ''' <summary>
    ''' Gets the GUID for this component
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides MustOverride ReadOnly Property ComponentGuid() As System.Guid

#End Region

End Class


''' <summary>
''' This class represents an abstract Grasshopper component which wraps
''' an function.  For example: a class can inherit from
''' this class and an Exp(x) function component.  The main difference 
''' between the Operator and Function components lies in the number of 
''' Input parameters and how the parameters are laid out in the component.  
''' Operators have 2 inputs laid out as underneath:
''' 
''' A_______
'''        |
'''        |----> Result
''' B_______|
''' 
''' Whereas functions have 1 input (or more) laid out as underneath:
'''       _______
''' x____|       |
'''      |       |----> y
'''      |_______|
''' 
''' </summary>
''' <remarks></remarks>
Public MustInherit Class AbstractComplexFunction
    Inherits GH_Component

#Region "Constructors"

    ''' <summary>
    ''' Passes the name, abbreviation, description, category and subcategory straight to
    ''' GH_Component. Each subclass supplies its own text.
    ''' </summary>
    Public Sub New(ByVal iName As String, _
                   ByVal iAbbreviation As String, _
                   ByVal iDescription As String, _
                   ByVal sCategory As String, _
                   ByVal sSubCategory As String)
        MyBase.New(iName, iAbbreviation, iDescription, sCategory, sSubCategory)

    End Sub

#End Region

#Region "MSC Inherited methods"

    ''' <summary>
    ''' A function gets exactly one complex input x at index 0 and one output y. Subclasses register
    ''' no parameters of their own.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_ComplexParam("Input", "x", "Input value")

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_ComplexParam("Output", "y", "Output value")

    End Sub

    ''' <summary>
    ''' Runs once for each input value. Only a valid x reaches PerformOperation, so an
    ''' implementation never sees a missing or invalid value. Otherwise y stays empty.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        'some vars for inpur numbers
        Dim x As Complex = New Complex()

        'recover the input values from the Grasshopper Input
        If Not DA.GetData(0, x) Then Return

        If Not x.IsValid Then Return

        'perform the operation
        Dim y As Complex = PerformOperation(x)

        'output the number
        DA.SetData(0, y)

    End Sub

#End Region

#Region "abstract methods and props"

    ''' <summary>
    ''' Concrete implementations of this class should implement this
    ''' method to define precisely what operation is being actualised 
    ''' by this class.
    ''' </summary>
    ''' <param name="x">A Complex value to pass to the function</param>
    ''' <returns>The output of the complex function frpm value x</returns>
    ''' <remarks></remarks>
    Protected MustOverride Function PerformOperation(ByVal x As Complex) As Complex

    ''' <summary>
    ''' Gets the Bitmap to display in the toolbar
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides MustOverride ReadOnly Property Icon() As System.Drawing.Bitmap

    ''' <summary>
    ''' Gets the GUID for this component
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides MustOverride ReadOnly Property ComponentGuid() As System.Guid

#End Region

End Class

End Namespace
