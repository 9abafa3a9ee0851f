' Defines Grasshopper components that apply one binary arithmetic operator to two inputs of
' loosely typed data: integers, booleans, numbers, complex numbers, points, vectors and colours.
' An abstract base component reads inputs A and B. If an input is text, the base first evaluates
' it as an expression. It then dispatches on the pair of input types to one of fourteen
' overridable per-type functions. Each base version of those functions only reports an error and
' returns Nothing. The addition, subtraction and multiplication components override just the pairs
' they support, and the returned object becomes the single output.
Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Rhino.Geometry
Imports MathComponents.ColourComponents

Namespace OperatorComponents

    ''' <summary>
    ''' Concrete operators must register two inputs and override ComponentGuid, Icon and the pair
    ''' functions they support. Any pair they leave alone falls back to an error message with no
    ''' output value.
    ''' </summary>
    Public MustInherit Class AbstractGenericOperator : Inherits GH_Component : Implements IGH_InitCodeAware

        ''' <summary>
        ''' Places the component under the Math category, Operators subcategory. The second
        ''' constructor lets a subclass choose a different location.
        ''' </summary>
        Protected Sub New(ByVal name As String, ByVal abbreviation As String, ByVal description As String)
            MyBase.new(name, abbreviation, description, "Math", "Operators")
        End Sub

        Protected Sub New(ByVal name As String, ByVal abbreviation As String, ByVal description As String, ByVal category As String, ByVal subcategory As String)
            MyBase.new(name, abbreviation, description, category, subcategory)
        End Sub

        ''' <summary>
        ''' Init code goes only to the input at index 1, which is B. A subclass that registers fewer
        ''' than two inputs would leave this call without a target.
        ''' </summary>
        Public Shadows Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
            AssignInitCodeToInputParameter(1, code)
        End Sub

        ''' <summary>
        ''' A single untyped output is used because the result type depends on the input pair: for
        ''' example, Int+Int gives an Integer or a Double, Vec×Vec gives a number, and Pt+Vec gives
        ''' a point.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_GenericParam("Result", "R", "The result of the " + Me.Name)
        End Sub

        ''' <summary>
        ''' Each call handles one A/B pair: fetch, convert text, dispatch, then write whatever
        ''' object the chosen pair function returns to output 0.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim A As IGH_QuickCast = Nothing
            Dim B As IGH_QuickCast = Nothing
            ' Both inputs are required; if either has no data, the component exits without setting
            ' the output or adding a message.
            If Not DA.GetData(0, A) Then Exit Sub
            If Not DA.GetData(1, B) Then Exit Sub

            ' Text is parsed as an expression so that, for example, "2*3" takes part as the
            ' integer or number it evaluates to. If evaluation yields nothing usable, the
            ' component stops with an error.
            If A.QC_Type = GH_QuickCastType.text Then
                A = StringToQC(A.QC_Text)
                If A Is Nothing Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "String could not be evaluated as an expression")
                    Exit Sub
                End If
            End If

            If B.QC_Type = GH_QuickCastType.text Then
                B = StringToQC(B.QC_Text)
                If B Is Nothing Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "String could not be evaluated as an expression")
                    Exit Sub
                End If
            End If

            ' Mixed scalar pairs are promoted to the wider type. Int with Num calls NumNum with
            ' both inputs read as doubles, and Int or Num with Complex calls CpxCpx with both
            ' inputs read as complex numbers. A type not listed in either Select leaves the output
            ' unset and adds no message.
            Select Case A.QC_Type
                Case GH_QuickCastType.bool, GH_QuickCastType.int
                    Select Case B.QC_Type
                        Case GH_QuickCastType.bool, GH_QuickCastType.int : DA.SetData(0, IntInt(A.QC_Int, B.QC_Int))
                        Case GH_QuickCastType.num : DA.SetData(0, NumNum(A.QC_Num, B.QC_Num))
                        Case GH_QuickCastType.complex : DA.SetData(0, CpxCpx(A.QC_Complex, B.QC_Complex))
                        ' The integer is widened to Double when passed, so Int+Pt and Num+Pt reach
                        ' the same NumPt override.
                        Case GH_QuickCastType.pt : DA.SetData(0, NumPt(A.QC_Int, B.QC_Pt))
                        Case GH_QuickCastType.vec : DA.SetData(0, NumVec(A.QC_Int, B.QC_Vec))
                        Case GH_QuickCastType.col : DA.SetData(0, NumCol(A.QC_Int, B.QC_Col))
                    End Select

                Case GH_QuickCastType.num
                    Select Case B.QC_Type
                        Case GH_QuickCastType.bool, GH_QuickCastType.int : DA.SetData(0, NumNum(A.QC_Num, B.QC_Int))
                        Case GH_QuickCastType.num : DA.SetData(0, NumNum(A.QC_Num, B.QC_Num))
                        Case GH_QuickCastType.complex : DA.SetData(0, CpxCpx(A.QC_Complex, B.QC_Complex))
                        Case GH_QuickCastType.pt : DA.SetData(0, NumPt(A.QC_Num, B.QC_Pt))
                        Case GH_QuickCastType.vec : DA.SetData(0, NumVec(A.QC_Num, B.QC_Vec))
                        Case GH_QuickCastType.col : DA.SetData(0, NumCol(A.QC_Num, B.QC_Col))
                    End Select
                ' Complex pairs only with scalars. Geometry and colour partners are rejected here
                ' directly, without calling any pair function.
                Case GH_QuickCastType.complex
                    Select Case B.QC_Type
                        Case GH_QuickCastType.bool, GH_QuickCastType.int : DA.SetData(0, CpxCpx(A.QC_Complex, B.QC_Complex))
                        Case GH_QuickCastType.num : DA.SetData(0, CpxCpx(A.QC_Complex, B.QC_Complex))
                        Case GH_QuickCastType.complex : DA.SetData(0, CpxCpx(A.QC_Complex, B.QC_Complex))
                        Case GH_QuickCastType.pt : AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " is not defined for [Complex] and [Point]")
                        Case GH_QuickCastType.vec : AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " is not defined for [Complex] and [Vector]")
                        Case GH_QuickCastType.col : AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " is not defined for [Complex] and [Colour]")
                    End Select

                Case GH_QuickCastType.pt
                    Select Case B.QC_Type
                        Case GH_QuickCastType.bool, GH_QuickCastType.int : DA.SetData(0, PtNum(A.QC_Pt, B.QC_Int))
                        Case GH_QuickCastType.num : DA.SetData(0, PtNum(A.QC_Pt, B.QC_Num))
                        Case GH_QuickCastType.complex : AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " is not defined for [Point] and [Complex]")
                        Case GH_QuickCastType.pt : DA.SetData(0, PtPt(A.QC_Pt, B.QC_Pt))
                        Case GH_QuickCastType.vec : DA.SetData(0, PtVec(A.QC_Pt, B.QC_Vec))
                        ' A point or vector paired with a colour, and a colour paired with a point
                        ' or vector, is sent to ColCol with both inputs read through QC_Col.
                        Case GH_QuickCastType.col : DA.SetData(0, ColCol(A.QC_Col, B.QC_Col))
                    End Select
                Case GH_QuickCastType.vec
                    Select Case B.QC_Type
                        Case GH_QuickCastType.bool, GH_QuickCastType.int : DA.SetData(0, VecNum(A.QC_Vec, B.QC_Int))
                        Case GH_QuickCastType.num : DA.SetData(0, VecNum(A.QC_Vec, B.QC_Num))
                        Case GH_QuickCastType.complex : AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " is not defined for [Vector] and [Complex]")
                        Case GH_QuickCastType.pt : DA.SetData(0, VecPt(A.QC_Vec, B.QC_Pt))
                        Case GH_QuickCastType.vec : DA.SetData(0, VecVec(A.QC_Vec, B.QC_Vec))
                        Case GH_QuickCastType.col : DA.SetData(0, ColCol(A.QC_Col, B.QC_Col))
                    End Select
                Case GH_QuickCastType.col
                    Select Case B.QC_Type
                        Case GH_QuickCastType.bool, GH_QuickCastType.int : DA.SetData(0, ColNum(A.QC_Col, B.QC_Int))
                        Case GH_QuickCastType.num : DA.SetData(0, ColNum(A.QC_Col, B.QC_Num))
                        Case GH_QuickCastType.complex : AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " is not defined for [Color] and [Complex]")
                        Case GH_QuickCastType.pt : DA.SetData(0, ColCol(A.QC_Col, B.QC_Col))
                        Case GH_QuickCastType.vec : DA.SetData(0, ColCol(A.QC_Col, B.QC_Col))
                        Case GH_QuickCastType.col : DA.SetData(0, ColCol(A.QC_Col, B.QC_Col))
                    End Select
            End Select
        End Sub

        ''' <summary>
        ''' Converts expression text into a quick-cast value, so SolveInstance can dispatch on it as
        ''' if it had been wired in. Nothing means the text produced no supported value. It is
        ''' Friend Shared, so other code in the assembly can use it without a component instance.
        ''' </summary>
        Friend Shared Function StringToQC(ByVal s As String) As IGH_QuickCast
            Dim p As New GH_ExpressionParser(False)
            ' The syntax is rewritten before evaluation so the parser receives it in the form it
            ' evaluates.
            s = GH_ExpressionSyntaxWriter.RewriteAll(s)
            Dim v As GH_Variant = p.Evaluate(s)
            If v Is Nothing Then Return Nothing

            Select Case v.Type
                Case GH_VariantType.[null] : Return Nothing
                Case GH_VariantType.bool : Return New GH_Boolean(v._Bool)
                Case GH_VariantType.int : Return New GH_Integer(v._Int)
                Case GH_VariantType.[double] : Return New GH_Number(v._Double)
                Case GH_VariantType.complex : Return New GH_ComplexNumber(v._Complex)
                ' A string result is evaluated again as a further expression rather than returned
                ' as text, because text is not one of the dispatchable types.
                Case GH_VariantType.[string] : Return StringToQC(v._String)
                Case GH_VariantType.point : Return New GH_Point(v._Point)
                ' A plane is reduced to its origin point, so it then takes the point branches of
                ' the dispatch.
                Case GH_VariantType.plane : Return New GH_Point(v._Plane.Origin)
                ' Any other variant type, for example a vector produced by an expression, is
                ' treated like a failed evaluation, and the caller reports an error.
                Case Else : Return Nothing
            End Select
        End Function

        ' Methods to be overridden
        Protected Overridable Function CpxCpx(ByVal A As Types.Complex, ByVal B As Types.Complex) As Object
            ' Each default pair function adds an error naming the operator and returns Nothing.
            ' DA.SetData then receives Nothing, so unsupported combinations show an error instead
            ' of a value.
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for two Complex Numbers")
            Return Nothing
        End Function
        Protected Overridable Function NumNum(ByVal A As Double, ByVal B As Double) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for two Numbers")
            Return Nothing
        End Function
        Protected Overridable Function IntInt(ByVal A As Integer, ByVal B As Integer) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for two Integers")
            Return Nothing
        End Function
        Protected Overridable Function PtPt(ByVal A As Point3d, ByVal B As Point3d) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for two Points")
            Return Nothing
        End Function
        Protected Overridable Function VecVec(ByVal A As Vector3d, ByVal B As Vector3d) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for two Vectors")
            Return Nothing
        End Function
        Protected Overridable Function PtVec(ByVal A As Point3d, ByVal B As Vector3d) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for a Point and a Vector")
            Return Nothing
        End Function
        Protected Overridable Function VecPt(ByVal A As Vector3d, ByVal B As Point3d) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for a Vector and a Point")
            Return Nothing
        End Function
        Protected Overridable Function VecNum(ByVal A As Vector3d, ByVal B As Double) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for a Vector and a Number")
            Return Nothing
        End Function
        Protected Overridable Function NumVec(ByVal A As Double, ByVal B As Vector3d) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for a Number and a Vector")
            Return Nothing
        End Function
        Protected Overridable Function PtNum(ByVal A As Point3d, ByVal B As Double) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for a Point and a Number")
            Return Nothing
        End Function
        Protected Overridable Function NumPt(ByVal A As Double, ByVal B As Point3d) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for a Number and a Point")
            Return Nothing
        End Function
        Protected Overridable Function ColCol(ByVal A As Color, ByVal B As Color) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for two Colours")
            Return Nothing
        End Function
        Protected Overridable Function ColNum(ByVal A As Color, ByVal B As Double) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for a Colour and a Number")
            Return Nothing
        End Function
        Protected Overridable Function NumCol(ByVal A As Double, ByVal B As Color) As Object
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Name + " isn't defined for a Number and a Colour")
            Return Nothing
        End Function

        ''' <summary>
        ''' The three operator classes below each override this with their own fixed GUID.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid
            End Get
        End Property

        ''' <summary>
        ''' Registers nothing here. Subclasses must register A at index 0 and B at index 1, because
        ''' SolveInstance reads those indices and SetInitCode targets index 1.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        End Sub
    End Class

    ''' <summary>
    ''' Addition supports every same-type pair, Pt+Vec and Vec+Pt. Scalar-with-point,
    ''' scalar-with-vector and scalar-with-colour pairs keep the base errors.
    ''' </summary>
    Public Class Operator_Addition : Inherits AbstractGenericOperator

        Sub New()
            MyBase.new("Addition", "A+B", "Mathematical addition")
        End Sub


        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_Summation
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{D18DB32B-7099-4eea-85C4-8BA675EE8EC3}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property

        ''' <summary>
        ''' The order matters: the first registered input is A at index 0, and the second is B at
        ''' index 1.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_GenericParam("A", "A", "First item for addition")
            pManager.Register_GenericParam("B", "B", "Second item for addition")
        End Sub

        Protected Overrides Function IntInt(ByVal A As Integer, ByVal B As Integer) As Object
            ' The sum is computed in Int64 so it cannot wrap. If it falls outside the Int32 range
            ' it is returned as a Double. For example, 2,000,000,000 + 2,000,000,000 =
            ' 4,000,000,000 > 2,147,483,647, so the result is the Double 4.0E9; 3 + 4 stays the
            ' Integer 7.
            Dim c As Int64 = Convert.ToInt64(A) + Convert.ToInt64(B)
            If (c > Int32.MaxValue OrElse c < Int32.MinValue) Then
                Return Convert.ToDouble(c)
            Else
                Return Convert.ToInt32(c)
            End If
        End Function

        Protected Overrides Function NumNum(ByVal A As Double, ByVal B As Double) As Object
            Return A + B
        End Function

        Protected Overrides Function PtPt(ByVal A As Point3d, ByVal B As Point3d) As Object
            Return A + B
        End Function

        Protected Overrides Function VecVec(ByVal A As Vector3d, ByVal B As Vector3d) As Object
            Return A + B
        End Function

        Protected Overrides Function PtVec(ByVal A As Point3d, ByVal B As Vector3d) As Object
            Return A + B
        End Function

        Protected Overrides Function VecPt(ByVal A As Vector3d, ByVal B As Point3d) As Object
            Return A + B
        End Function

        Protected Overrides Function CpxCpx(ByVal A As Types.Complex, ByVal B As Types.Complex) As Object
            Return A + B
        End Function

        Protected Overrides Function ColCol(ByVal A As Color, ByVal B As Color) As Object
            ' Channels are copied into Integers so each sum is taken on plain integers rather than
            ' bytes. Sums can exceed 255, for example red 200 + 100 = 300, and are handed
            ' unchanged to ColourFromARGB.
            Dim a1 As Integer = A.A, a2 As Integer = B.A, a3 As Integer, r1 As Integer = A.R, r2 As Integer = B.R, r3 As Integer, g1 As Integer = A.G, g2 As Integer = B.G, g3 As Integer, b1 As Integer = A.B, b2 As Integer = B.B, b3 As Integer
            a3 = a1 + a2 : r3 = r1 + r2 : g3 = g1 + g2 : b3 = b1 + b2
            Return ColourUtil.ColourFromARGB(a3, r3, g3, b3)
        End Function
    End Class

    ''' <summary>
    ''' Subtraction follows the same pairs as addition. The operand order is always A minus B.
    ''' </summary>
    Public Class Operator_Subtraction : Inherits AbstractGenericOperator

        Sub New()
            MyBase.new("Subtraction", "A-B", "Mathematical subtraction")
        End Sub

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_Subtraction
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{2C56AB33-C7CC-4129-886C-D5856B714010}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_GenericParam("A", "A", "Item to subtract from (minuend)")
            pManager.Register_GenericParam("B", "B", "Item to subtract (subtrahend)")
        End Sub

        Protected Overrides Function IntInt(ByVal A As Integer, ByVal B As Integer) As Object
            ' Same Int64 widening as in addition. For example, -2,000,000,000 - 2,000,000,000 =
            ' -4,000,000,000 < Int32.MinValue, so the result is returned as a Double.
            Dim c As Int64 = Convert.ToInt64(A) - Convert.ToInt64(B)
            If (c > Int32.MaxValue OrElse c < Int32.MinValue) Then
                Return Convert.ToDouble(c)
            Else
                Return Convert.ToInt32(c)
            End If
        End Function

        Protected Overrides Function NumNum(ByVal A As Double, ByVal B As Double) As Object
            Return A - B
        End Function

        Protected Overrides Function PtPt(ByVal A As Point3d, ByVal B As Point3d) As Object
            Return A - B
        End Function

        Protected Overrides Function VecVec(ByVal A As Vector3d, ByVal B As Vector3d) As Object
            Return A - B
        End Function

        Protected Overrides Function PtVec(ByVal A As Point3d, ByVal B As Vector3d) As Object
            Return A - B
        End Function

        Protected Overrides Function VecPt(ByVal A As Vector3d, ByVal B As Point3d) As Object
            ' The point is first converted to a vector, so the result is a vector difference. For
            ' example, vector (5,5,0) minus point (1,2,0) gives vector (4,3,0).
            Return A - (New Vector3d(B))
        End Function

        Protected Overrides Function CpxCpx(ByVal A As Types.Complex, ByVal B As Types.Complex) As Object
            Return A - B
        End Function

        Protected Overrides Function ColCol(ByVal A As Color, ByVal B As Color) As Object
            Dim a1 As Integer = A.A, a2 As Integer = B.A, a3 As Integer, r1 As Integer = A.R, r2 As Integer = B.R, r3 As Integer, g1 As Integer = A.G, g2 As Integer = B.G, g3 As Integer, b1 As Integer = A.B, b2 As Integer = B.B, b3 As Integer
            ' Differences can be negative, for example red 50 - 200 = -150. The raw values go to
            ' ColourFromARGB.
            a3 = a1 - a2 : r3 = r1 - r2 : g3 = g1 - g2 : b3 = b1 - b2
            Return ColourUtil.ColourFromARGB(a3, r3, g3, b3)
        End Function
    End Class

    ''' <summary>
    ''' Multiplication covers scalars, complex numbers, scalar-with-vector, scalar-with-point and
    ''' all colour pairs. Pt×Pt, Pt×Vec and Vec×Pt are not overridden, so they keep the base errors.
    ''' </summary>
    Public Class Operator_Multiplication : Inherits AbstractGenericOperator

        Sub New()
            MyBase.new("Multiplication", "A×B", "Mathematical multiplication")
        End Sub

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_Multiplication
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{B8963BB1-AA57-476e-A20E-ED6CF635A49C}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_GenericParam("A", "A", "First item for multiplication")
            pManager.Register_GenericParam("B", "B", "Second item for multiplication")
        End Sub

        Protected Overrides Function IntInt(ByVal A As Integer, ByVal B As Integer) As Object
            ' The product of two Int32 values always fits in Int64, whose range is at least 2^62
            ' in magnitude. For example, 100,000 × 100,000 = 10,000,000,000 exceeds Int32.MaxValue
            ' and is returned as a Double.
            Dim c As Int64 = Convert.ToInt64(A) * Convert.ToInt64(B)
            If (c > Int32.MaxValue OrElse c < Int32.MinValue) Then
                Return Convert.ToDouble(c)
            Else
                Return Convert.ToInt32(c)
            End If
        End Function

        Protected Overrides Function NumNum(ByVal A As Double, ByVal B As Double) As Object
            Return A * B
        End Function

        Protected Overrides Function VecVec(ByVal A As Vector3d, ByVal B As Vector3d) As Object
            ' In RhinoCommon, Vector3d times Vector3d is the dot product, so this pair yields a
            ' number. For example, (1,2,3)·(4,5,6) = 32.
            Return A * B
        End Function

        Protected Overrides Function NumVec(ByVal A As Double, ByVal B As Vector3d) As Object
            Return A * B
        End Function

        Protected Overrides Function VecNum(ByVal A As Vector3d, ByVal B As Double) As Object
            Return A * B
        End Function

        Protected Overrides Function PtNum(ByVal A As Point3d, ByVal B As Double) As Object
            Return A * B
        End Function

        Protected Overrides Function NumPt(ByVal A As Double, ByVal B As Point3d) As Object
            Return A * B
        End Function

        Protected Overrides Function CpxCpx(ByVal A As Types.Complex, ByVal B As Types.Complex) As Object
            Return A * B
        End Function
        ''' <summary>
        ''' A shared factor that turns a 0..255 channel into the 0..1 range. It is computed once for
        ''' all instances.
        ''' </summary>
        Private Shared _255 As Double = 1 / 255

        Protected Overrides Function ColCol(ByVal A As Color, ByVal B As Color) As Object
            Dim a1 As Double = A.A, a2 As Double = B.A, a3 As Double, r1 As Double = A.R, r2 As Double = B.R, r3 As Double, g1 As Double = A.G, g2 As Double = B.G, g3 As Double, b1 As Double = A.B, b2 As Double = B.B, b3 As Double
            ' Each channel is scaled to 0..1 before multiplying, so for channel inputs 0..255 the
            ' products also lie in 0..1. For example, red 255 and 128 gives 1 × 0.502 ≈ 0.502, and
            ' any channel of 0 gives 0.
            a3 = _255 * a1 * (_255 * a2) : r3 = _255 * r1 * (_255 * r2) : g3 = _255 * g1 * (_255 * g2) : b3 = _255 * b1 * (_255 * b2)
            Return ColourUtil.ColourFromARGB(a3, r3, g3, b3)
        End Function

        Protected Overrides Function NumCol(ByVal A As Double, ByVal B As Color) As Object
            ' Each colour channel, alpha included, is scaled by the number and then divided by
            ' 255. For example, red 200 with A = 0.5 gives 200 × 0.5 / 255 ≈ 0.392. Factors above
            ' 1 can push channels past 1.
            Dim a1 As Double = B.A * A * _255, r1 As Double = B.R * A * _255, g1 As Double = B.G * A * _255, b1 As Double = B.B * A * _255
            Return ColourUtil.ColourFromARGB(a1, r1, g1, b1)
        End Function

        Protected Overrides Function ColNum(ByVal A As Color, ByVal B As Double) As Object
            ' This mirrors NumCol with the operands swapped, so Colour×Number and Number×Colour
            ' give the same channels.
            Dim a1 As Double = A.A * B * _255, r1 As Double = A.R * B * _255, g1 As Double = A.G * B * _255, b1 As Double = A.B * B * _255
            Return ColourUtil.ColourFromARGB(a1, r1, g1, b1)
        End Function
    End Class

End Namespace
