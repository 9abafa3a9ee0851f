' Defines Grasshopper components for scalar arithmetic and for summing lists.
' Component_AbstractOperator is a template: it registers two number inputs and one number output,
' reads both values in SolveInstance, and hands them to PerformOperation, which each derived class
' overrides with a single binary operation; some derived classes also replace the input
' registration to rename or retype the two inputs. Three mass-addition components derive from
' GH_Component directly and read a whole list: the older two sum numbers, one of them also
' emitting running totals, while Component_MassAddition first classifies the items and then sums
' them as integers, numbers, complex numbers or vectors. Every concrete class except
' Component_NBaseLogarithm and Component_MassAddition reports hidden exposure.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions

Imports System.Windows.Forms

Imports Rhino
Imports Rhino.Commands
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace OperatorComponents

    ''' <summary>
    ''' Subclasses must supply PerformOperation, Icon and ComponentGuid; registration and the
    ''' read-compute-write flow are shared unless a subclass overrides them.
    ''' </summary>
    Public MustInherit Class Component_AbstractOperator
        Inherits GH_Component
        Implements IGH_InitCodeAware

        ''' <summary>
        ''' Grasshopper passes init code through IGH_InitCodeAware; the code is assigned to input
        ''' index 1, so it sets the second operand B, not A.
        ''' </summary>
        Public Sub SetInitCode(ByVal code As String) Implements Grasshopper.Kernel.IGH_InitCodeAware.SetInitCode
            AssignInitCodeToInputParameter(1, code)
        End Sub

        Public Sub New(ByVal iName As String, ByVal iAbbreviation As String, ByVal iDescription As String, ByVal sCategory As String, ByVal sSubCategory As String)
            MyBase.New(iName, iAbbreviation, iDescription, sCategory, sSubCategory)
        End Sub

        ''' <summary>
        ''' Slot order matters: SolveInstance reads index 0 as A and index 1 as B. Every subclass
        ''' that overrides this method still registers exactly two inputs in those slots.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            pManager.Register_DoubleParam("First number", "A", "First number")
            pManager.Register_DoubleParam("Second number", "B", "Second number")
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            pManager.Register_DoubleParam("Result", "R", "Result")
        End Sub

        Protected MustOverride Function PerformOperation(ByVal A As Double, ByVal B As Double) As Double

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            Dim dblA As GH_Number = Nothing
            Dim dblB As GH_Number = Nothing

            ' If either input yields no data, the method returns before SetData, so the output
            ' gets no value for this iteration.
            If Not DA.GetData(0, dblA) Then Exit Sub
            If Not DA.GetData(1, dblB) Then Exit Sub

            ' Invalid numbers are skipped the same way, so PerformOperation is only reached with
            ' two values that passed IsValid.
            If Not dblA.IsValid Then Exit Sub
            If Not dblB.IsValid Then Exit Sub

            ' The values are unwrapped to plain Doubles for the subclass, and the result is
            ' wrapped again in a new GH_Number for output index 0.
            Dim dblRes As Double = PerformOperation(dblA.Value, dblB.Value)

            DA.SetData(0, New GH_Number(dblRes))

        End Sub
        ''' <summary>
        ''' Re-declared as MustOverride so each concrete operator has to give its own icon and GUID.
        ''' </summary>
        Protected MustOverride Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Public MustOverride Overrides ReadOnly Property ComponentGuid() As System.Guid

    End Class

    Public Class Component_Summation_OBSOLETE
        Inherits Component_AbstractOperator

        Public Sub New()
            ' Category "Scalar" with subcategory "Operators" groups this with the other legacy
            ' arithmetic operators; Max and Min use "Util" and Power uses "Polynomials".
            MyBase.New("Addition", "Add", "Add two numbers.", "Scalar", "Operators")
        End Sub

        Protected Overrides Function PerformOperation(ByVal A As Double, ByVal B As Double) As Double
            Return A + B
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Summation
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{CAE37D1C-8146-4e0b-9CF1-14CB3E337B94}")
            End Get
        End Property

    End Class

    Public Class Component_Subtraction_OBSOLETE
        Inherits Component_AbstractOperator

        Public Sub New()
            MyBase.New("Subtraction", "Minus", "Subtract two numbers.", "Scalar", "Operators")
        End Sub

        Protected Overrides Function PerformOperation(ByVal A As Double, ByVal B As Double) As Double
            ' Operand order is significant: A minus B, so 2 and 5 give -3.
            Return A - B
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Subtraction
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{F4A20A34-97E6-4ff5-9B26-7F7ED7A1E333}")
            End Get
        End Property

    End Class

    Public Class Component_Multiplication_OBSOLETE : Inherits Component_AbstractOperator

        Public Sub New()
            MyBase.New("Multiplication", "Mult", "Multiply two numbers.", "Scalar", "Operators")
        End Sub

        Protected Overrides Function PerformOperation(ByVal A As Double, ByVal B As Double) As Double
            Return A * B
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Multiplication
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{3E6383E9-AF39-427b-801A-19CA916160FA}")
            End Get
        End Property

    End Class

    Public Class Component_Division_OBSOLETE : Inherits Component_AbstractOperator

        Public Sub New()
            MyBase.New("Division", "Div", "Divide two numbers.", "Scalar", "Operators")
        End Sub

        Protected Overrides Function PerformOperation(ByVal A As Double, ByVal B As Double) As Double
            ' Division by zero is handled before dividing. 0 over 0 returns 0, a negative
            ' numerator returns Double.MinValue (the most negative finite double, not negative
            ' infinity), and a positive one returns Double.MaxValue; for example, 3 and 0 give
            ' about 1.8E+308 rather than infinity.
            If A = 0.0 And B = 0.0 Then Return 0.0
            If A < 0.0 And B = 0.0 Then Return Double.MinValue
            If A > 0.0 And B = 0.0 Then Return Double.MaxValue
            ' With a non-zero B this is ordinary floating-point division, e.g. 7 and 2 give 3.5.
            Return A / B
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Division
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{EC875825-61E4-4c1c-A343-0E0CEE0B321B}")
            End Get
        End Property

    End Class

    Public Class Component_Max_OBSOLETE : Inherits Component_AbstractOperator

        Public Sub New()
            MyBase.New("Maximum", "Max", "Find the larger of two numbers.", "Scalar", "Util")
        End Sub

        Protected Overrides Function PerformOperation(ByVal A As Double, ByVal B As Double) As Double
            ' Math.Max on doubles: 4 and -1 give 4, and a NaN operand makes the result NaN.
            Return Math.Max(A, B)
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Max
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{E9B807A3-DD48-4c2c-BADA-E4F8E0EDBBDB}")
            End Get
        End Property

    End Class

    Public Class Component_Min_OBSOLETE : Inherits Component_AbstractOperator

        Public Sub New()
            MyBase.New("Minimum", "Min", "Find the lower of two numbers", "Scalar", "Util")
        End Sub

        Protected Overrides Function PerformOperation(ByVal A As Double, ByVal B As Double) As Double
            ' Math.Min mirrors Max: 4 and -1 give -1.
            Return Math.Min(A, B)
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Min
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{532B722D-9368-42ee-B99D-64A4732EE99A}")
            End Get
        End Property

    End Class

    Public Class Component_Modulus_OBSOLETE : Inherits Component_AbstractOperator

        Public Sub New()
            MyBase.New("Modulus", "Mod", "Divide two numbers and return only the remainder.", "Scalar", "Operators")
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        ''' <summary>
        ''' Replaces the inputs with integer parameters in the same two slots; the inherited
        ''' SolveInstance still requests them as GH_Number, so they reach PerformOperation as
        ''' whole-valued Doubles.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            pManager.Register_IntegerParam("Base number", "A", "The base number")
            pManager.Register_IntegerParam("Modulus", "B", "The modulus")
        End Sub

        Protected Overrides Function PerformOperation(ByVal A As Double, ByVal B As Double) As Double
            ' Convert.ToInt32 rounds each Double to the nearest integer, with halves going to the
            ' even neighbour, before the integer Mod. The result takes the sign of A, e.g. -7 and
            ' 3 give -1, and it is widened back to Double on return.
            Return Convert.ToInt32(A) Mod Convert.ToInt32(B)
        End Function

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{481E1F0D-A945-4662-809D-F49D1A8F40BD}")
            End Get
        End Property

    End Class

    Public Class Component_Modulus_OBSOLETE_AS_WELL : Inherits Component_AbstractOperator

        Public Sub New()
            MyBase.New("Modulus", "Mod", "Divide two numbers and return only the remainder.", "Scalar", "Operators")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            ' Same two slots as the base, but named as base and modulus and kept as doubles, so
            ' fractional values survive.
            pManager.Register_DoubleParam("Base number", "A", "The base number")
            pManager.Register_DoubleParam("Modulus", "B", "The modulus")
        End Sub

        Protected Overrides Function PerformOperation(ByVal A As Double, ByVal B As Double) As Double
            ' Floating-point Mod keeps the fraction and the sign of A: 7.5 and 2 give 1.5, -7.5
            ' and 2 give -1.5, and a zero B gives NaN.
            Return A Mod B
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Modulus
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{9EBCCBB4-F3E3-4ee1-AF31-2F301F2516F0}")
            End Get
        End Property

    End Class

    Public Class Component_Power_OBSOLETE : Inherits Component_AbstractOperator

        Public Sub New()
            MyBase.New("Power", "Pow", "Raise a number to a power.", "Scalar", "Polynomials")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            pManager.Register_DoubleParam("Base number", "A", "The base number to raise to a power")
            pManager.Register_DoubleParam("Exponent", "B", "The exponent of the operation")
        End Sub

        Protected Overrides Function PerformOperation(ByVal A As Double, ByVal B As Double) As Double
            ' VB's ^ on doubles: 2 and 3 give 8, while a negative base with a fractional exponent,
            ' such as -8 and 1/3, gives NaN.
            Return A ^ B
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_MachtsVerheffen
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{96C8C5F2-5F8E-4bb3-B19F-EB61D9CEFA46}")
            End Get
        End Property

    End Class

    Public Class Component_NBaseLogarithm : Inherits Component_AbstractOperator

        Public Sub New()
            ' Unlike the hidden operators, this one sits in the Math category and is not hidden.
            MyBase.New("Log N", "LogN", "Return the N-base logarithm of a number.", "Math", "Polynomials")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            ' V is slot 0, so it reaches PerformOperation as A; the base is slot 1 and arrives as
            ' B.
            pManager.Register_DoubleParam("Number", "V", "Value")
            pManager.Register_DoubleParam("Base", "B", "Logarithm base")
        End Sub

        Protected Overrides Function PerformOperation(ByVal A As Double, ByVal B As Double) As Double
            ' Math.Log(A, B) is the logarithm of A in base B: 8 and 2 give 3, while a base of 1 or
            ' a negative number gives NaN.
            Return Math.Log(A, B)
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' The two flags are combined bitwise, placing the component in the tertiary
                ' toolbar section with the obscure flag also set.
                Return GH_Exposure.obscure Or GH_Exposure.tertiary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_LogN
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{7AB8D289-26A2-4dd4-B4AD-DF5B477999D8}")
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Hidden list summer that derives straight from GH_Component, so it supplies its own
    ''' registration and SolveInstance instead of the two-operand template.
    ''' </summary>
    Public Class Component_MassAddition_OBSOLETE : Inherits GH_Component

        Public Sub New()
            MyBase.New("Mass Addition", "MA", "Perform mass addition of a list of numbers", "Scalar", "Util")
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            ' List access hands the whole input list to a single SolveInstance call instead of one
            ' item per call.
            pManager.Register_DoubleParam("Input", "I", "Input values for mass addition", GH_ParamAccess.list)
        End Sub

        Protected Overrides Sub RegisterOutputParams(pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.Register_DoubleParam("Result", "R", "Resulting of mass addition")
        End Sub

        Protected Overrides Sub SolveInstance(DA As Grasshopper.Kernel.IGH_DataAccess)

            Dim _nums As New List(Of GH_Number)


            ' Without list data the method returns before SetData, so R stays empty.
            If Not DA.GetDataList(0, _nums) Then Exit Sub

            Dim _mass As Double = 0.0
            For Each nmb As GH_Number In _nums

                ' Null entries are skipped, so 1, null, 2 gives 3.
                If nmb Is Nothing Then Continue For

                _mass += nmb.Value

            Next

            DA.SetData(0, New GH_Number(_mass))
        End Sub

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{BB64B2FB-F87A-432f-86F8-393F4EE21310}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_MassAddition
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Second hidden variant: alongside the grand total it adds a Pr output holding running totals.
    ''' </summary>
    Public Class Component_MassAddition_OBSOLETE_AS_WELL : Inherits GH_Component

        Public Sub New()
            MyBase.New("Mass Addition", "MA", "Perform mass addition of a list of numbers", "Scalar", "Util")
        End Sub

        Protected Overrides Sub RegisterInputParams(pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
            pManager.Register_DoubleParam("Input", "I", "Input values for mass addition", GH_ParamAccess.list)
        End Sub

        Protected Overrides Sub RegisterOutputParams(pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
            pManager.Register_DoubleParam("Result", "R", "Resulting of mass addition")
            pManager.Register_DoubleParam("Partial Result", "Pr", "List of partial results")
        End Sub

        Protected Overrides Sub SolveInstance(DA As Grasshopper.Kernel.IGH_DataAccess)

            Dim _num As New List(Of GH_Number)
            If Not DA.GetDataList(0, _num) Then Exit Sub

            Dim _Result As New List(Of GH_Number)

            Dim _res As Double = 0.0

            For i As Integer = 0 To _num.Count - 1

                ' A skipped null adds no entry to the running totals, so Pr can be shorter than
                ' the input list.
                If _num(i) Is Nothing Then Continue For

                _res += _num(i).Value

                ' The first kept number is copied with DuplicateNumber, and each later entry is
                ' the previous partial plus the current value. For example, 1, null, 2, 3 gives R
                ' = 6 and Pr = 1, 3, 6.
                If _Result.Count = 0 Then
                    _Result.Add(_num(i).DuplicateNumber)
                Else
                    _Result.Add(New GH_Number(_Result(_Result.Count - 1).Value + _num(i).Value))
                End If

            Next

            ' The total is passed as a plain Double, while the partials are already wrapped as
            ' GH_Number.
            DA.SetData(0, _res)
            DA.SetDataList(1, _Result)

        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{74D95062-0BEC-4a4e-9026-5141FCA954A6}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_MassAddition
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Visible successor to the two hidden summers: generic input and outputs let one component sum
    ''' integers, numbers, complex numbers or vectors, with the kind chosen from the items received.
    ''' </summary>
    Public Class Component_MassAddition : Inherits GH_Component

        Public Sub New()
            MyBase.New("Mass Addition", "MA", "Perform mass addition of a list of items", "Math", "Operators")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            pManager.Register_GenericParam("Input", "I", "Input values for mass addition (either numbers or vectors)", GH_ParamAccess.list)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            pManager.Register_GenericParam("Result", "R", "Result of mass addition")
            pManager.Register_GenericParam("Partial Result", "Pr", "List of partial results")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            ' Retrieve inputs
            Dim _obj As New List(Of IGH_QuickCast)
            ' Items are requested as IGH_QuickCast so each can report its kind through QC_Type and
            ' convert itself to int, double, complex or vector during summing.
            If Not DA.GetDataList(0, _obj) Then Exit Sub

            ' Perform modifications
            Dim isIntegers As Boolean = True
            ' All four candidate kinds start true, and each item can only clear flags. The kind
            ' that is summed is the first one still true, in the order integers, numbers, complex,
            ' vectors.
            Dim isNumbers As Boolean = True
            Dim isVectors As Boolean = True
            Dim isComplex As Boolean = True

            For i As Integer = 0 To _obj.Count - 1

                ' If the object is NULL, skip it
                If _obj(i) Is Nothing Then Continue For

                ' Parse the object if it of type "text"
                If _obj(i).QC_Type = GH_QuickCastType.text Then

                    ' Text is evaluated as an expression and the list entry is replaced in place,
                    ' so both the classification below and the summing loops later see the
                    ' evaluated value; text that evaluates to any other variant type stays text.
                    Dim prs As New GH_ExpressionParser(False)
                    Dim result As GH_Variant = prs.Evaluate(_obj(i).QC_Text)

                    Select Case result.Type
                        Case GH_VariantType.[double]
                            _obj(i) = New GH_Number(result._Double)
                        Case GH_VariantType.int
                            _obj(i) = New GH_Integer(result._Int)
                        ' A point result is stored as a vector, so it later counts toward the
                        ' vector case.
                        Case GH_VariantType.point
                            _obj(i) = New GH_Vector(result._Vector)
                    End Select

                End If

                ' Each item clears the kinds it cannot join. Booleans and integers exclude only
                ' vectors; doubles also exclude integers; complex values leave only complex;
                ' points and vectors leave only vectors; anything else, including unevaluated
                ' text, clears every flag. For example, 1, 2.5, 3 leaves numbers and complex, and
                ' numbers wins.
                Select Case _obj(i).QC_Type
                    ' Check if integers or numbers
                    Case GH_QuickCastType.bool, GH_QuickCastType.int
                        isVectors = False
                    Case GH_QuickCastType.num
                        isIntegers = False
                        isVectors = False
                    ' Check if complex
                    Case GH_QuickCastType.complex
                        isIntegers = False
                        isNumbers = False
                        isVectors = False
                    ' Check if vectors
                    Case GH_QuickCastType.pt, GH_QuickCastType.vec
                        isIntegers = False
                        isNumbers = False
                        isComplex = False
                    Case Else
                        isIntegers = False
                        isNumbers = False
                        isVectors = False
                        isComplex = False
                End Select


                ' Once every flag is false, for example an integer mixed with a vector, the error
                ' is reported and none of the branches below runs, so no output is set.
                If Not isIntegers AndAlso Not isNumbers AndAlso Not isComplex AndAlso Not isVectors Then
                    Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Mass addition requires lists of pure numbers or vectors")
                End If

            Next

            ' If every item is null, no flag is ever cleared, so this branch runs and outputs 0
            ' with an empty partial list.
            If isIntegers Then

                ' Perform mass addition of integers
                Dim _listParts As New List(Of GH_Integer)
                Dim _res As Integer = 0

                For i As Integer = 0 To _obj.Count - 1

                    If _obj(i) Is Nothing Then Continue For

                    ' Each non-null item adds its QC_Int value and records the running total, e.g.
                    ' 1, 2, 3 gives 6 with partials 1, 3, 6.
                    _res += _obj(i).QC_Int
                    _listParts.Add(New GH_Integer(_res))

                Next

                DA.SetData(0, _res)
                DA.SetDataList(1, _listParts)

            ElseIf isNumbers Then

                ' Perform mass addition of numbers
                Dim _listParts As New List(Of GH_Number)
                Dim _res As Double = 0.0

                For i As Integer = 0 To _obj.Count - 1

                    If _obj(i) Is Nothing Then Continue For

                    ' Integers and booleans in a mixed list are read through QC_Num here, e.g. 1,
                    ' 2.5, 3 gives 6.5 with partials 1, 3.5, 6.5.
                    _res += _obj(i).QC_Num
                    _listParts.Add(New GH_Number(_res))

                Next

                DA.SetData(0, _res)
                DA.SetDataList(1, _listParts)

            ElseIf isComplex Then

                ' Perform mass addition of complex numbers
                Dim _listParts As New List(Of GH_ComplexNumber)
                ' Reached only when at least one item is complex and the rest are booleans,
                ' integers, doubles or complex; each is converted through QC_Complex before
                ' adding.
                Dim _res As Complex = Complex.Zero

                For i As Integer = 0 To _obj.Count - 1

                    If _obj(i) Is Nothing Then Continue For

                    _res += _obj(i).QC_Complex
                    _listParts.Add(New GH_ComplexNumber(_res))

                Next

                DA.SetData(0, _res)
                DA.SetDataList(1, _listParts)

            ElseIf isVectors Then

                ' Perform mass addition of vectors
                Dim _listParts As New List(Of GH_Vector)
                ' Reached only when every non-null item was a point or a vector, including points
                ' produced from evaluated text; each is added through QC_Vec.
                Dim _res As Vector3d = Vector3d.Zero

                For i As Integer = 0 To _obj.Count - 1

                    If _obj(i) Is Nothing Then Continue For

                    _res += _obj(i).QC_Vec
                    _listParts.Add(New GH_Vector(_res))

                Next

                DA.SetData(0, _res)
                DA.SetDataList(1, _listParts)

            End If

        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Tertiary exposure without the hidden flag keeps this component on the toolbar,
                ' unlike the legacy summers.
                Return GH_Exposure.tertiary
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{5B850221-B527-4bd6-8C62-E94168CD6EFA}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_MassAddition
            End Get
        End Property
    End Class

End Namespace
