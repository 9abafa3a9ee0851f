Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Expressions

  ''' <summary>
  ''' Holds one value of a script expression together with a kind tag from GH_ScriptVariantType.
  ''' Every operator dispatches on the kind tags of its operands. Supported pairs produce a new
  ''' variant, and any other pair throws an Exception whose message names the operator and both
  ''' kinds. No operator converts between kinds except where a branch does so explicitly. For that
  ''' reason integer 2 and double 2.0 are never equal, and ordering them throws.
  ''' </summary>
  Public Class GH_ScriptVariant

#Region " Constructors "

    ''' <summary>
    ''' Initializes a new instance of the GH_ScriptVariant class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_ScriptVariant class.
    ''' </summary>
    Public Sub New(ByVal val As Double)
      m_value = val
      m_type = GH_ScriptVariantType.[double]
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_ScriptVariant class.
    ''' </summary>
    Public Sub New(ByVal val As Integer)
      m_value = val
      m_type = GH_ScriptVariantType.integer
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_ScriptVariant class.
    ''' </summary>
    Public Sub New(ByVal val As Byte)
      ' The byte is stored as a boxed Int32 so that the Integer getter's DirectCast succeeds. A
      ' boxed Byte would fail to unbox as Integer.
      m_value = Convert.ToInt32(val)
      m_type = GH_ScriptVariantType.integer
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_ScriptVariant class.
    ''' </summary>
    Public Sub New(ByVal val As Boolean)
      m_value = val
      m_type = GH_ScriptVariantType.boolean
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_ScriptVariant class.
    ''' </summary>
    Public Sub New(ByVal val As String)
      m_value = val
      m_type = GH_ScriptVariantType.string
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_ScriptVariant class.
    ''' </summary>
    Public Sub New(ByVal val As Date)
      m_value = val
      m_type = GH_ScriptVariantType.datetime
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_ScriptVariant class.
    ''' </summary>
    Public Sub New(ByVal val As Point3d)
      m_value = val
      m_type = GH_ScriptVariantType.point
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_ScriptVariant class.
    ''' </summary>
    Public Sub New(ByVal val As Vector3d)
      m_value = val
      m_type = GH_ScriptVariantType.[vector]
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_ScriptVariant class.
    ''' </summary>
    Public Sub New(ByVal val As Plane)
      m_value = val
      m_type = GH_ScriptVariantType.plane
    End Sub

#End Region

#Region " Member variables "

    ''' <summary>
    ''' This value contains the actual content of the GH_ScriptVariant.
    ''' </summary>
    Protected m_value As Object

    ''' <summary>
    ''' This enum contains a value describing how the content of the GH_ScriptVariant
    ''' should be used.
    ''' </summary>
    Protected m_type As GH_ScriptVariantType

#End Region

#Region " Operator Overloads "

    ''' <summary>
    ''' Convert a Boolean value to a GH_ScriptVariant instance.
    ''' </summary>
    ''' <param name="in">Boolean input.</param>
    ''' <returns>A new GH_ScriptVariant instance.</returns>
    Public Shared Widening Operator CType(ByVal [in] As Boolean) As GH_ScriptVariant
      Return New GH_ScriptVariant([in])
    End Operator

    ''' <summary>
    ''' Convert an Integer to a GH_ScriptVariant instance.
    ''' </summary>
    ''' <param name="in">Int32 input.</param>
    ''' <returns>A new GH_ScriptVariant instance.</returns>
    Public Shared Widening Operator CType(ByVal [in] As Integer) As GH_ScriptVariant
      Return New GH_ScriptVariant([in])
    End Operator

    ''' <summary>
    ''' Convert a Double value to a GH_ScriptVariant instance.
    ''' </summary>
    ''' <param name="in">Double input.</param>
    ''' <returns>A new GH_ScriptVariant instance.</returns>
    Public Shared Widening Operator CType(ByVal [in] As Double) As GH_ScriptVariant
      Return New GH_ScriptVariant([in])
    End Operator

    ''' <summary>
    ''' Convert a String object to a GH_ScriptVariant instance.
    ''' </summary>
    ''' <param name="in">String object input.</param>
    ''' <returns>A new GH_ScriptVariant instance.</returns>
    Public Shared Widening Operator CType(ByVal [in] As String) As GH_ScriptVariant
      Return New GH_ScriptVariant([in])
    End Operator

    ''' <summary>
    ''' Convert a DateTime value to a GH_ScriptVariant instance.
    ''' </summary>
    ''' <param name="in">DateTime input.</param>
    ''' <returns>A new GH_ScriptVariant instance.</returns>
    Public Shared Widening Operator CType(ByVal [in] As Date) As GH_ScriptVariant
      Return New GH_ScriptVariant([in])
    End Operator

    ''' <summary>
    ''' Convert a Point3d value to a GH_ScriptVariant instance.
    ''' </summary>
    ''' <param name="in">Point3d input.</param>
    ''' <returns>A new GH_ScriptVariant instance.</returns>
    Public Shared Widening Operator CType(ByVal [in] As Point3d) As GH_ScriptVariant
      Return New GH_ScriptVariant([in])
    End Operator

    ''' <summary>
    ''' Convert a Vector3d value to a GH_ScriptVariant instance.
    ''' </summary>
    ''' <param name="in">Vector3d input.</param>
    ''' <returns>A new GH_ScriptVariant instance.</returns>
    Public Overloads Shared Widening Operator CType(ByVal [in] As Vector3d) As GH_ScriptVariant
      Return New GH_ScriptVariant([in])
    End Operator

    ''' <summary>
    ''' Convert a Plane value to a GH_ScriptVariant instance.
    ''' </summary>
    ''' <param name="in">Plane input.</param>
    ''' <returns>A new GH_ScriptVariant instance.</returns>
    Public Shared Widening Operator CType(ByVal [in] As Plane) As GH_ScriptVariant
      Return New GH_ScriptVariant([in])
    End Operator

    ''' <summary>
    ''' Convert a GH_ScriptVariant value to a Boolean type.
    ''' </summary>
    ''' <param name="in">GH_ScriptVariant input.</param>
    ''' <returns>The Boolean value, or whatever best qualifies as such.</returns>
    Public Shared Narrowing Operator CType(ByVal [in] As GH_ScriptVariant) As Boolean
      ' The narrowing conversions use the typed getters directly, so a variant of a different kind
      ' throws InvalidCastException rather than being coerced. A Nothing variant throws
      ' NullReferenceException.
      Return [in].[Boolean]
    End Operator

    ''' <summary>
    ''' Convert a GH_ScriptVariant value to a Int32 type.
    ''' </summary>
    ''' <param name="in">GH_ScriptVariant input.</param>
    ''' <returns>The Int32 value, or whatever best qualifies as such.</returns>
    Public Shared Narrowing Operator CType(ByVal [in] As GH_ScriptVariant) As Integer
      Return [in].[Integer]
    End Operator

    ''' <summary>
    ''' Convert a GH_ScriptVariant value to a Double type.
    ''' </summary>
    ''' <param name="in">GH_ScriptVariant input.</param>
    ''' <returns>The Double value, or whatever best qualifies as such.</returns>
    Public Shared Narrowing Operator CType(ByVal [in] As GH_ScriptVariant) As Double
      Return [in].[Double]
    End Operator

    ''' <summary>
    ''' Convert a GH_ScriptVariant value to a String type.
    ''' </summary>
    ''' <param name="in">GH_ScriptVariant input.</param>
    ''' <returns>The String value, or whatever best qualifies as such.</returns>
    Public Shared Narrowing Operator CType(ByVal [in] As GH_ScriptVariant) As String
      Return [in].[String]
    End Operator

    ''' <summary>
    ''' Convert a GH_ScriptVariant value to a DateTime type.
    ''' </summary>
    ''' <param name="in">GH_ScriptVariant input.</param>
    ''' <returns>The DateTime value, or whatever best qualifies as such.</returns>
    Public Shared Narrowing Operator CType(ByVal [in] As GH_ScriptVariant) As Date
      Return [in].[DateTime]
    End Operator

    ''' <summary>
    ''' Convert a GH_ScriptVariant value to a Point3d type.
    ''' </summary>
    ''' <param name="in">GH_ScriptVariant input.</param>
    ''' <returns>The Point3d value, or whatever best qualifies as such.</returns>
    Public Shared Narrowing Operator CType(ByVal [in] As GH_ScriptVariant) As Point3d
      Return [in].[Point]
    End Operator

    ''' <summary>
    ''' Convert a GH_ScriptVariant value to a Vector3d type.
    ''' </summary>
    ''' <param name="in">GH_ScriptVariant input.</param>
    ''' <returns>The Vector3d value, or whatever best qualifies as such.</returns>
    Public Shared Narrowing Operator CType(ByVal [in] As GH_ScriptVariant) As Vector3d
      Return [in].[Vector]
    End Operator

    ''' <summary>
    ''' Convert a GH_ScriptVariant value to a Plane type.
    ''' </summary>
    ''' <param name="in">GH_ScriptVariant input.</param>
    ''' <returns>The Plane value, or whatever best qualifies as such.</returns>
    Public Shared Narrowing Operator CType(ByVal [in] As GH_ScriptVariant) As Plane
      Return [in].[Plane]
    End Operator

    ''' <summary>
    ''' Returns the type and the value of this GH_ScriptVariant as text.
    ''' </summary>
    Public Overrides Function ToString() As String
      ' Produces text such as "integer::5", which is the kind name followed by the stored value.
      Return String.Format("{0}::{1}", m_type, m_value)
    End Function

#Region "Helper Methods"
    ''' <summary>
    ''' Throw a new Exception for a Null operator.
    ''' </summary>
    Protected Shared Sub ThrowNullOperatorException(ByVal sName As String)
      ' Every operator's null check funnels through here, so a Nothing operand raises an Exception
      ' rather than producing a null result.
      Throw New Exception(String.Format("Operator {0} cannot be used on a null reference", sName))
    End Sub

    ''' <summary>
    ''' Throw a new Exception for an unsupported unary operator.
    ''' </summary>
    Protected Shared Sub ThrowOperatorException(ByVal op_name As String, ByVal A As GH_ScriptVariantType)
      ThrowOperatorException(op_name, String.Format("{0}", A))
    End Sub

    ''' <summary>
    ''' Throw a new Exception for an unsupported unary operator.
    ''' </summary>
    Protected Shared Sub ThrowOperatorException(ByVal op_name As String, ByVal A As String)
      Throw New Exception(String.Format("Operator {0} not defined for {1}.", op_name, A))
    End Sub

    ''' <summary>
    ''' Throw a new Exception for an unsupported binary operator.
    ''' </summary>
    Protected Shared Sub ThrowOperatorException(ByVal op_name As String, ByVal A As GH_ScriptVariantType, ByVal B As GH_ScriptVariantType)
      ThrowOperatorException(op_name, String.Format("{0}", A), String.Format("{0}", B))
    End Sub

    ''' <summary>
    ''' Throw a new Exception for an unsupported binary operator.
    ''' </summary>
    Protected Shared Sub ThrowOperatorException(ByVal op_name As String, ByVal A As String, ByVal B As String)
      Throw New Exception(String.Format("Operator {0} not defined for {1} and {2}.", op_name, A, B))
    End Sub
#End Region

#Region " Unary Operator Overloads "

    ''' <summary>
    ''' Negate value.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <returns>If the input is a Double value the negative Double value is returned.
    ''' If the input is an Integer value the opposite Integer value, if the input is a
    ''' Boolean value then the False is returned for True and vice versa.</returns>
    Public Shared Operator -(ByVal A As GH_ScriptVariant) As GH_ScriptVariant
      If A Is Nothing Then
        ' The Return after each throwing helper is never reached. It is there because the compiler
        ' does not know that the helper always throws.
        ThrowNullOperatorException("- (inversion)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(-A.Double)
      ElseIf A.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(-A.Integer)
      ElseIf A.m_type = GH_ScriptVariantType.boolean Then
        ' For booleans, unary minus behaves like Not.
        Return New GH_ScriptVariant(Not A.Boolean)
      ElseIf A.m_type = GH_ScriptVariantType.point Then
        Dim pt As Point3d = A.Point
        ' Negating a point negates each coordinate, which mirrors it through the origin.
        Return New GH_ScriptVariant(New Point3d(-pt.X, -pt.Y, -pt.Z))
      ElseIf A.m_type = GH_ScriptVariantType.[vector] Then
        Return New GH_ScriptVariant(A.Vector * -1.0)
      ElseIf A.m_type = GH_ScriptVariantType.plane Then
        ' Plane is a structure and the getter unboxes a copy, so flipping P leaves A's stored
        ' plane untouched. Flip swaps the X and Y axes and reverses Z.
        Dim P As Plane = A.Plane
        P.Flip()
        Return New GH_ScriptVariant(P)
      ElseIf A.m_type = GH_ScriptVariantType.[string] Then
        ' Negating text reverses its characters, so "abc" gives "cba".
        Dim chars As Char() = A.String.ToCharArray()
        Array.Reverse(chars)
        Return New GH_ScriptVariant(New String(chars))
      Else
        ' Datetime and undefined kinds have no negation and end up here.
        ThrowOperatorException("- (negation)", A.m_type)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' Identity function.
    ''' Returns a new GH_ScriptVariant instance by copying the input.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <returns>A copy of A.</returns>
    Public Shared Operator +(ByVal A As GH_ScriptVariant) As GH_ScriptVariant
      If A Is Nothing Then
        ThrowNullOperatorException("+ (identity)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.boolean Then
        ' Each branch rebuilds the value through its typed getter, so the result is a separate
        ' variant of the same kind. Kinds without a branch throw.
        Return New GH_ScriptVariant(A.Boolean)
      ElseIf A.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(A.Double)
      ElseIf A.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Integer)
      ElseIf A.m_type = GH_ScriptVariantType.datetime Then
        Return New GH_ScriptVariant(A.DateTime)
      ElseIf A.m_type = GH_ScriptVariantType.[string] Then
        Return New GH_ScriptVariant(A.String)
      ElseIf A.m_type = GH_ScriptVariantType.point Then
        Return New GH_ScriptVariant(A.Point)
      ElseIf A.m_type = GH_ScriptVariantType.[vector] Then
        Return New GH_ScriptVariant(A.Vector)
      ElseIf A.m_type = GH_ScriptVariantType.plane Then
        Return New GH_ScriptVariant(A.Plane)
      Else
        ThrowOperatorException("+ (identity)", A.m_type)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' Negation.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <returns>A GH_ScriptVariant indicating the logical opposite of A.</returns>
    Public Shared Operator Not(ByVal A As GH_ScriptVariant) As GH_ScriptVariant
      If A Is Nothing Then
        ThrowNullOperatorException("Not (negation)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.boolean Then
        Return New GH_ScriptVariant(Not A.Boolean)
      Else
        ThrowOperatorException("Not (negation)", A.m_type)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' Is True.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <returns>True if it is True.</returns>
    Public Shared Operator IsTrue(ByVal A As GH_ScriptVariant) As Boolean
      If A Is Nothing Then
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.[nothing] Then
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.boolean Then
        Return A.Boolean
      Else
        ThrowOperatorException("IsTrue", A.m_type)
        Return False
      End If
    End Operator

    ''' <summary>
    ''' Is False.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <returns>True if it is False.</returns>
    Public Shared Operator IsFalse(ByVal A As GH_ScriptVariant) As Boolean
      If A Is Nothing Then
        Return True
      ElseIf A.m_type = GH_ScriptVariantType.[nothing] Then
        Return True
      ElseIf A.m_type = GH_ScriptVariantType.boolean Then
        Return Not A.[Boolean]
      Else
        ThrowOperatorException("IsFalse", A.m_type)
        Return False
      End If
    End Operator
#End Region

#Region "Binary Operator Overloads"
    ''' <summary>
    ''' Subtraction.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>A GH_ScriptVariant holding the subtraction result.</returns>
    Public Shared Operator -(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As GH_ScriptVariant
      If A Is Nothing OrElse B Is Nothing Then
        ThrowNullOperatorException("- (subtraction)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        ' Mixed integer and double pairs are promoted to double, so 1.5 - 2 gives the double -0.5.
        Return New GH_ScriptVariant(A.Double - B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Double - B.Integer)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(A.Integer - B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Integer - B.Integer)
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.point Then
        Dim PA As Point3d = A.Point
        Dim PB As Point3d = B.Point
        ' Point3d minus Point3d yields a Vector3d in RhinoCommon, so the result is tagged as a
        ' vector, not a point.
        Return New GH_ScriptVariant(PA - PB)
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.[vector] Then
        Dim VB As Vector3d = B.Vector
        Dim PA As Point3d = A.Point
        Return New GH_ScriptVariant(PA - VB)
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.point Then
        Dim VA As Vector3d = A.Vector
        Dim PB As Point3d = B.Point
        ' The point is treated as a position vector, so the result is a vector. For example
        ' (5,5,5) - point (1,2,3) gives (4,3,2).
        Return New GH_ScriptVariant(VA - New Vector3d(PB))
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.[vector] Then
        Dim VB As Vector3d = B.Vector
        Dim VA As Vector3d = A.Vector
        Return New GH_ScriptVariant(VA - VB)
      ElseIf A.m_type = GH_ScriptVariantType.[string] AndAlso B.m_type = GH_ScriptVariantType.[string] Then
        Dim SB As String = B.String
        Dim SA As String = A.String
        ' Removes every occurrence of B from A, so "banana" - "an" gives "ba". String.Replace
        ' throws ArgumentException when B is the empty string.
        Return New GH_ScriptVariant(SA.Replace(SB, String.Empty))
      Else
        ThrowOperatorException("- (subtraction)", A.m_type, B.m_type)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' Addition.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>A GH_ScriptVariant holding the addition result.</returns>
    Public Shared Operator +(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As GH_ScriptVariant
      If A Is Nothing OrElse B Is Nothing Then
        ThrowNullOperatorException("+ (addition)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        ' Only the pairs listed below are supported. Point-kind and vector-kind operands can be
        ' combined in either order.
        Return New GH_ScriptVariant(A.Double + B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Double + B.Integer)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(A.Integer + B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Integer + B.Integer)
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.point Then
        Dim PB As Point3d = B.Point
        Dim PA As Point3d = A.Point
        ' Point3d + Point3d yields a Point3d, which is the coordinate-wise sum. For example
        ' (1,2,3) + (4,5,6) gives (5,7,9).
        Return New GH_ScriptVariant(PA + PB)
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.[vector] Then
        Dim VB As Vector3d = B.Vector
        Dim PA As Point3d = A.Point
        Return New GH_ScriptVariant(PA + VB)
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.point Then
        Dim VA As Vector3d = A.Vector
        Dim PB As Point3d = B.Point
        ' Vector3d + Point3d yields a Point3d in RhinoCommon, so this result is tagged as a point,
        ' just like point + vector.
        Return New GH_ScriptVariant(VA + PB)
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.[vector] Then
        Dim VB As Vector3d = B.Vector
        Dim VA As Vector3d = A.Vector
        Return New GH_ScriptVariant(VA + VB)
      ElseIf A.m_type = GH_ScriptVariantType.[string] AndAlso B.m_type = GH_ScriptVariantType.[string] Then
        Dim SB As String = B.String
        Dim SA As String = A.String
        ' For two strings, addition concatenates them exactly like the & operator does.
        Return New GH_ScriptVariant(SA + SB)
      Else
        ThrowOperatorException("+ (addition)", A.m_type, B.m_type)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' Concatenation.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>A GH_ScriptVariant holding the concatenation result.</returns>
    Public Shared Operator &(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As GH_ScriptVariant
      If A Is Nothing OrElse B Is Nothing Then
        ThrowNullOperatorException("& (concatenation)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.[string] AndAlso B.m_type = GH_ScriptVariantType.[string] Then
        Return New GH_ScriptVariant(A.String + B.String)
      Else
        ' Any mix of kinds is accepted here. Both raw values are formatted with the current
        ' culture, and the result is always string-kind. For example integer 3 & double 1.5 gives
        ' "31.5" in a culture that uses a dot separator.
        Return New GH_ScriptVariant(String.Format("{0}{1}", A.[Object], B.[Object]))
      End If
    End Operator

    ''' <summary>
    ''' Multiplication.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>A GH_ScriptVariant holding the multiplication result.</returns>
    Public Shared Operator *(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As GH_ScriptVariant
      If A Is Nothing OrElse B Is Nothing Then
        ThrowNullOperatorException("* (multiplication)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(A.Double * B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Double * B.Integer)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(A.Integer * B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.integer Then
        ' Integer * integer stays integer-kind, while any pairing with a double produces a double.
        Return New GH_ScriptVariant(A.Integer * B.Integer)
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(A.Vector * B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Vector * CDbl(B.Integer))
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.[vector] Then
        Return New GH_ScriptVariant(B.Vector * A.Double)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.[vector] Then
        Return New GH_ScriptVariant(B.Vector * CDbl(A.Integer))
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        ' Scales each coordinate of the point, and the result stays point-kind.
        Return New GH_ScriptVariant(A.Point * B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Point * CDbl(B.Integer))
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.point Then
        Return New GH_ScriptVariant(B.Point * A.Double)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.point Then
        Return New GH_ScriptVariant(B.Point * CDbl(A.Integer))
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(A.Vector * B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Vector * CDbl(B.Integer))
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.[vector] Then
        Return New GH_ScriptVariant(B.Vector * A.Double)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.[vector] Then
        Return New GH_ScriptVariant(B.Vector * CDbl(A.Integer))
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.point Then
        ' RhinoCommon's Vector3d * Vector3d is the dot product, so this branch returns a
        ' double-kind variant, not a vector. For example (1,2,3) * (4,5,6) gives 4 + 10 + 18 = 32.
        Return New GH_ScriptVariant(New Vector3d(A.Point) * New Vector3d(B.Point))
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.[vector] Then
        Return New GH_ScriptVariant(New Vector3d(A.Point) * B.Vector)
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.point Then
        Return New GH_ScriptVariant(A.Vector * New Vector3d(B.Point))
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.[vector] Then
        Return New GH_ScriptVariant(A.Vector * B.Vector)
      ElseIf A.m_type = GH_ScriptVariantType.[string] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Dim RVal As String = String.Empty
        Dim xCount As Integer = B.Integer
        ' The repetition count comes from the integer on the right. A count of 0 or less yields
        ' the empty string, and "ab" * 3 gives "ababab". Integer * string has no branch and
        ' throws.
        For xIndex As Integer = 1 To xCount
          RVal += A.String
        Next
        Return New GH_ScriptVariant(RVal)
      Else
        ThrowOperatorException("* (multiplication)", A.m_type, B.m_type)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' Division.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>A GH_ScriptVariant holding the division result.</returns>
    Public Shared Operator /(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As GH_ScriptVariant
      If A Is Nothing OrElse B Is Nothing Then
        ThrowNullOperatorException("/ (division)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        ' Double division by zero follows IEEE rules and gives Infinity or NaN instead of
        ' throwing.
        Return New GH_ScriptVariant(A.Double / B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Double / B.Integer)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(A.Integer / B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.integer Then
        ' Both integers are widened before dividing, so 7 / 2 gives the double 3.5 and not 3.
        ' Dividing by 0 gives Infinity or NaN rather than an exception.
        Return New GH_ScriptVariant(CDbl(A.Integer) / CDbl(B.Integer))
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(A.Vector / B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        ' The integer divisor is widened so that the Vector3d / Double operator applies.
        Return New GH_ScriptVariant(A.Vector / CDbl(B.Integer))
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(A.Point / B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Point / CDbl(B.Integer))
      Else
        ThrowOperatorException("/ (division)", A.m_type, B.m_type)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' Integer division.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>A GH_ScriptVariant holding the integer division result.</returns>
    Public Shared Operator \(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As GH_ScriptVariant
      If A Is Nothing OrElse B Is Nothing Then
        ThrowNullOperatorException("\ (integer division)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        ' Convert.ToInt64 rounds to the nearest whole number, with midpoints going to the even
        ' neighbour, before dividing. For example 7.5 \ 2.0 becomes 8 \ 2 = 4, and 6.5 \ 2.0
        ' becomes 6 \ 2 = 3. A divisor that rounds to 0 throws DivideByZeroException. The quotient
        ' is converted back, so the result is double-kind.
        Return New GH_ScriptVariant(CDbl(System.Convert.ToInt64(A.Double) \ System.Convert.ToInt64(B.Double)))
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        ' The double operand is rounded by Convert.ToInt64 and the quotient is a Long, which is
        ' then turned back into a double-kind result.
        Return New GH_ScriptVariant(CDbl(System.Convert.ToInt64(A.Double) \ B.Integer))
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        ' The double divisor is rounded first, so 7 \ 0.4 rounds the divisor to 0 and throws
        ' DivideByZeroException.
        Return New GH_ScriptVariant(CDbl(A.Integer \ System.Convert.ToInt64(B.Double)))
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.integer Then
        ' Only this branch keeps integer kind. A zero divisor throws DivideByZeroException.
        Return New GH_ScriptVariant(A.Integer \ B.Integer)
      Else
        ThrowOperatorException("\ (integer division)", A.m_type, B.m_type)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' Exponentiation operator.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>A GH_ScriptVariant holding the exponentiation result.</returns>
    Public Shared Operator ^(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As GH_ScriptVariant
      If A Is Nothing OrElse B Is Nothing Then
        ThrowNullOperatorException("^ (exponent)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        ' Numeric exponentiation always goes through Math.Pow, so even 2 ^ 3 produces the double
        ' 8.0. A negative base with a fractional exponent gives NaN.
        Return New GH_ScriptVariant(Math.Pow(A.Double, B.Double))
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(Math.Pow(A.Double, CDbl(B.Integer)))
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(Math.Pow(CDbl(A.Integer), B.Double))
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(Math.Pow(CDbl(A.Integer), CDbl(B.Integer)))
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Dim vv As Vector3d = A.Vector
        Dim vd As Double = B.Double
        ' The exponent is applied to each component separately, so (2,3,4) ^ 2 gives (4,9,16).
        ' This is not a vector operation.
        Return New GH_ScriptVariant(New Vector3d(Math.Pow(vv.X, vd), Math.Pow(vv.Y, vd), Math.Pow(vv.Z, vd)))
      ElseIf A.m_type = GH_ScriptVariantType.[vector] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Dim vv As Vector3d = A.Vector
        Dim vd As Integer = B.Integer
        Return New GH_ScriptVariant(New Vector3d(Math.Pow(vv.X, vd), Math.Pow(vv.Y, vd), Math.Pow(vv.Z, vd)))
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Dim pv As Point3d = A.Point
        Dim vd As Double = B.Double
        ' As with vectors, each coordinate is raised on its own, and the result stays point-kind.
        Return New GH_ScriptVariant(New Point3d(Math.Pow(pv.X, vd), Math.Pow(pv.Y, vd), Math.Pow(pv.Z, vd)))
      ElseIf A.m_type = GH_ScriptVariantType.point AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Dim pv As Point3d = A.Point
        Dim vd As Integer = B.Integer
        Return New GH_ScriptVariant(New Point3d(Math.Pow(pv.X, vd), Math.Pow(pv.Y, vd), Math.Pow(pv.Z, vd)))
      Else
        ThrowOperatorException("^ (exponent)", A.m_type, B.m_type)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' Remainder (Mod) operator.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>A GH_ScriptVariant holding the remainder result.</returns>
    Public Shared Operator Mod(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As GH_ScriptVariant
      If A Is Nothing OrElse B Is Nothing Then
        ThrowNullOperatorException("Mod (remainder)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        ' Mod keeps the sign of the dividend, so -7 Mod 3 gives -1. With doubles a zero divisor
        ' gives NaN.
        Return New GH_ScriptVariant(A.Double Mod B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.[double] AndAlso B.m_type = GH_ScriptVariantType.integer Then
        Return New GH_ScriptVariant(A.Double Mod B.Integer)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.[double] Then
        Return New GH_ScriptVariant(A.Integer Mod B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.integer AndAlso B.m_type = GH_ScriptVariantType.integer Then
        ' An integer Mod 0 throws DivideByZeroException.
        Return New GH_ScriptVariant(A.Integer Mod B.Integer)
      Else
        ThrowOperatorException("Mod (remainder)", A.m_type, B.m_type)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' Equality operator.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>True if the contents of both GH_ScriptVariant instances are equal. False if not.</returns>
    Public Shared Operator =(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As Boolean
      ' Two Nothing operands are equal, and exactly one Nothing makes the operands unequal.
      If A Is Nothing AndAlso B Is Nothing Then
        Return True
      ElseIf A Is Nothing OrElse B Is Nothing Then
        Return False
      ElseIf A.m_type <> B.m_type Then
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.[nothing] Then
        ' Every branch below compares B through the same typed getter as A. This is valid only
        ' because the kinds were already checked to be identical.
        Return True
      ElseIf A.m_type = GH_ScriptVariantType.boolean Then
        Return A.Boolean = B.Boolean
      ElseIf A.m_type = GH_ScriptVariantType.[double] Then
        ' Doubles are compared exactly, with no tolerance. For example 0.1 + 0.2 does not equal
        ' 0.3.
        Return A.Double = B.Double
      ElseIf A.m_type = GH_ScriptVariantType.integer Then
        Return A.Integer = B.Integer
      ElseIf A.m_type = GH_ScriptVariantType.datetime Then
        Return A.DateTime = B.DateTime
      ElseIf A.m_type = GH_ScriptVariantType.[string] Then
        Return A.String = B.String
      ElseIf A.m_type = GH_ScriptVariantType.point Then
        Return A.Point = B.Point
      ElseIf A.m_type = GH_ScriptVariantType.[vector] Then
        Return A.Vector = B.Vector
      ElseIf A.m_type = GH_ScriptVariantType.plane Then
        Return A.Plane = B.Plane
      Else
        ThrowOperatorException("= (equality)", A.m_type, B.m_type)
        Return False
      End If
    End Operator

    ''' <summary>
    ''' Inequality operator.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>True if the contents of both GH_ScriptVariant instances cannot be considered equal.</returns>
    Public Shared Operator <>(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As Boolean
      ' Every branch mirrors the equality operator, so for any pair, including pairs of different
      ' kinds, <> returns the opposite of =.
      If A Is Nothing AndAlso B Is Nothing Then
        Return False
      ElseIf A Is Nothing Then
        Return True
      ElseIf B Is Nothing Then
        Return True
      ElseIf A.m_type <> B.m_type Then
        Return True
      ElseIf A.m_type = GH_ScriptVariantType.[nothing] Then
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.boolean Then
        Return Not (A.Boolean = B.Boolean)
      ElseIf A.m_type = GH_ScriptVariantType.[double] Then
        Return Not (A.Double = B.Double)
      ElseIf A.m_type = GH_ScriptVariantType.integer Then
        Return Not (A.Integer = B.Integer)
      ElseIf A.m_type = GH_ScriptVariantType.datetime Then
        Return A.DateTime <> B.DateTime
      ElseIf A.m_type = GH_ScriptVariantType.[string] Then
        Return A.String <> B.String
      ElseIf A.m_type = GH_ScriptVariantType.point Then
        Return A.Point <> B.Point
      ElseIf A.m_type = GH_ScriptVariantType.[vector] Then
        Return A.Vector <> B.Vector
      ElseIf A.m_type = GH_ScriptVariantType.plane Then
        Return A.Plane <> B.Plane
      Else
        ThrowOperatorException("<> (inequality)", A.m_type, B.m_type)
        Return False
      End If
    End Operator

    ''' <summary>
    ''' Less than operator.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>True if A is considered less than B.</returns>
    Public Shared Operator <(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As Boolean
      If A Is Nothing AndAlso B Is Nothing Then
        Return False
      ElseIf A Is Nothing Then
        Return True
      ElseIf B Is Nothing Then
        Return False
      ElseIf A.m_type <> B.m_type Then
        ThrowOperatorException("< (less than)", A.m_type, B.m_type)
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.[nothing] Then
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.boolean Then
        Return (If(A.Boolean, 1, 0)) > (If(B.Boolean, 1, 0))
      ElseIf A.m_type = GH_ScriptVariantType.[double] Then
        Return A.Double < B.Double
      ElseIf A.m_type = GH_ScriptVariantType.integer Then
        Return A.Integer < B.Integer
      ElseIf A.m_type = GH_ScriptVariantType.datetime Then
        Return A.DateTime < B.DateTime
      ElseIf A.m_type = GH_ScriptVariantType.[string] Then
        Return A.String < B.String
      ElseIf A.m_type = GH_ScriptVariantType.point Then
        ' Points are ordered by their X coordinate only. Y and Z play no part.
        Return A.Point.X < B.Point.X
      ElseIf A.m_type = GH_ScriptVariantType.[vector] Then
        ' Vectors are ordered by length alone, so (3,4,0) and (0,0,5) are neither less nor greater
        ' than each other, yet they are still unequal under =.
        Return A.Vector.Length < B.Vector.Length
      Else
        ThrowOperatorException("< (less than)", A.m_type, B.m_type)
        Return False
      End If
    End Operator

    ''' <summary>
    ''' More than operator.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>True if A is considered more than B.</returns>
    Public Shared Operator >(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As Boolean
      If A Is Nothing AndAlso B Is Nothing Then
        Return False
      ElseIf A Is Nothing Then
        Return False
      ElseIf B Is Nothing Then
        Return True
      ElseIf A.m_type <> B.m_type Then
        ThrowOperatorException("> (more than)", A.m_type, B.m_type)
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.[nothing] Then
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.boolean Then
        Return (If(A.Boolean, 1, 0)) < (If(B.Boolean, 1, 0))
      ElseIf A.m_type = GH_ScriptVariantType.[double] Then
        Return A.Double > B.Double
      ElseIf A.m_type = GH_ScriptVariantType.integer Then
        Return A.Integer > B.Integer
      ElseIf A.m_type = GH_ScriptVariantType.datetime Then
        Return A.DateTime > B.DateTime
      ElseIf A.m_type = GH_ScriptVariantType.[string] Then
        Return A.String > B.String
      ElseIf A.m_type = GH_ScriptVariantType.point Then
        Return A.Point.X > B.Point.X
      ElseIf A.m_type = GH_ScriptVariantType.[vector] Then
        Return A.Vector.Length > B.Vector.Length
      Else
        ThrowOperatorException("> (more than)", A.m_type, B.m_type)
        Return False
      End If
    End Operator

    ''' <summary>
    ''' Less than or equality operator.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>True if A is considered less than or equal to B.</returns>
    Public Shared Operator <=(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As Boolean
      If A Is Nothing AndAlso B Is Nothing Then
        Return False
      ElseIf A Is Nothing Then
        Return True
      ElseIf B Is Nothing Then
        Return False
      ElseIf A.m_type <> B.m_type Then
        ThrowOperatorException("<= (less than or equal to)", A.m_type, B.m_type)
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.[nothing] Then
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.boolean Then
        Return (If(A.Boolean, 1, 0)) >= (If(B.Boolean, 1, 0))
      ElseIf A.m_type = GH_ScriptVariantType.[double] Then
        Return A.Double <= B.Double
      ElseIf A.m_type = GH_ScriptVariantType.integer Then
        Return A.Integer <= B.Integer
      ElseIf A.m_type = GH_ScriptVariantType.datetime Then
        Return A.DateTime <= B.DateTime
      ElseIf A.m_type = GH_ScriptVariantType.[string] Then
        Return A.String <= B.String
      ElseIf A.m_type = GH_ScriptVariantType.point Then
        Return A.Point.X <= B.Point.X
      ElseIf A.m_type = GH_ScriptVariantType.[vector] Then
        Return A.Vector.Length <= B.Vector.Length
      Else
        ThrowOperatorException("<= (less than or equal to)", A.m_type, B.m_type)
        Return False
      End If
    End Operator

    ''' <summary>
    ''' More than or equality operator.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>True if A is considered more than or equal to B.</returns>
    Public Shared Operator >=(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As Boolean
      If A Is Nothing AndAlso B Is Nothing Then
        Return False
      ElseIf A Is Nothing Then
        Return False
      ElseIf B Is Nothing Then
        Return True
      ElseIf A.m_type <> B.m_type Then
        ThrowOperatorException(">= (more than or equal to)", A.m_type, B.m_type)
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.[nothing] Then
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.boolean Then
        Return (If(A.Boolean, 1, 0)) <= (If(B.Boolean, 1, 0))
      ElseIf A.m_type = GH_ScriptVariantType.[double] Then
        Return A.Double >= B.Double
      ElseIf A.m_type = GH_ScriptVariantType.integer Then
        Return A.Integer >= B.Integer
      ElseIf A.m_type = GH_ScriptVariantType.datetime Then
        Return A.DateTime >= B.DateTime
      ElseIf A.m_type = GH_ScriptVariantType.[string] Then
        Return A.String >= B.String
      ElseIf A.m_type = GH_ScriptVariantType.point Then
        Return A.Point.X >= B.Point.X
      ElseIf A.m_type = GH_ScriptVariantType.[vector] Then
        Return A.Vector.Length >= B.Vector.Length
      Else
        ThrowOperatorException(">= (more than or equal to)", A.m_type, B.m_type)
        Return False
      End If
    End Operator

    ''' <summary>
    ''' Left shift operator.
    ''' </summary>
    ''' <param name="A">Integer GH_ScriptVariant instance.</param>
    ''' <param name="B">Shift amount.</param>
    ''' <returns>A GH_ScriptVariant holding the shift result.</returns>
    Public Shared Operator <<(ByVal A As GH_ScriptVariant, ByVal B As Integer) As GH_ScriptVariant
      If A Is Nothing Then
        ThrowNullOperatorException("<< (left shift)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.integer Then
        ' Visual Basic masks the shift count to its low 5 bits for Int32, so 1 << 33 gives 2. The
        ' amount is a plain Integer, not a variant.
        Return New GH_ScriptVariant(A.Integer << B)
      Else
        ThrowOperatorException("<< (left shift)", A.m_type, GH_ScriptVariantType.integer)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' Right shift operator.
    ''' </summary>
    ''' <param name="A">Integer GH_ScriptVariant instance.</param>
    ''' <param name="B">Shift amount.</param>
    ''' <returns>A GH_ScriptVariant holding the shift result.</returns>
    Public Shared Operator >>(ByVal A As GH_ScriptVariant, ByVal B As Integer) As GH_ScriptVariant
      If A Is Nothing Then
        ThrowNullOperatorException(">> (left right)")
        Return Nothing
      ElseIf A.m_type = GH_ScriptVariantType.integer Then
        ' The shift is arithmetic, so a negative value stays negative. For example -8 >> 1 gives
        ' -4.
        Return New GH_ScriptVariant(A.Integer >> B)
      Else
        ThrowOperatorException(">> (left right)", A.m_type, GH_ScriptVariantType.integer)
        Return Nothing
      End If
    End Operator

    ''' <summary>
    ''' And conjunction.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>A value indicating the conjunction result.</returns>
    Public Shared Operator And(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As Boolean
      If A Is Nothing OrElse B Is Nothing Then
        ThrowNullOperatorException("And (conjunction)")
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.boolean AndAlso B.m_type = GH_ScriptVariantType.boolean Then
        ' Only two boolean-kind operands are accepted, and the result is a plain Boolean rather
        ' than a variant.
        Return A.Boolean And B.Boolean
      Else
        ThrowOperatorException("And (conjunction)", A.m_type, B.m_type)
        Return False
      End If
    End Operator

    ''' <summary>
    ''' Or conjunction.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>A value indicating the conjunction result.</returns>
    Public Shared Operator Or(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As Boolean
      If A Is Nothing OrElse B Is Nothing Then
        ThrowNullOperatorException("And (conjunction)")
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.boolean AndAlso B.m_type = GH_ScriptVariantType.boolean Then
        Return A.Boolean Or B.Boolean
      Else
        ThrowOperatorException("And (conjunction)", A.m_type, B.m_type)
        Return False
      End If
    End Operator

    ''' <summary>
    ''' XOr conjunction.
    ''' </summary>
    ''' <param name="A">Any GH_ScriptVariant instance.</param>
    ''' <param name="B">Any GH_ScriptVariant instance.</param>
    ''' <returns>A value indicating the conjunction result.</returns>
    Public Shared Operator Xor(ByVal A As GH_ScriptVariant, ByVal B As GH_ScriptVariant) As Boolean
      If A Is Nothing OrElse B Is Nothing Then
        ThrowNullOperatorException("And (conjunction)")
        Return False
      ElseIf A.m_type = GH_ScriptVariantType.boolean AndAlso B.m_type = GH_ScriptVariantType.boolean Then
        Return A.Boolean Xor B.Boolean
      Else
        ThrowOperatorException("And (conjunction)", A.m_type, B.m_type)
        Return False
      End If
    End Operator

#End Region

#End Region

#Region " Properties "

    ''' <summary>
    ''' Type of this GH_ScriptVariant.
    ''' </summary>
    Public ReadOnly Property Type() As GH_ScriptVariantType
      Get
        ' Getters do not check this value. Callers must compare it against the getter they are
        ' about to use.
        Return m_type
      End Get
    End Property

    ''' <summary>
    ''' Double-Precision output value.
    ''' </summary>
    Public ReadOnly Property [Double]() As Double
      Get
        ' DirectCast unboxes only the exact stored type and does not look at m_type. Reading
        ' Double from an integer-kind variant throws InvalidCastException, so check Type before
        ' calling any getter.
        Return DirectCast(m_value, Double)
      End Get
    End Property

    ''' <summary>
    ''' Int32 Output value.
    ''' </summary>
    Public ReadOnly Property [Integer]() As Integer
      Get
        Return DirectCast(m_value, Integer)
      End Get
    End Property

    ''' <summary>
    ''' Boolean output value.
    ''' </summary>
    Public ReadOnly Property [Boolean]() As Boolean
      Get
        Return DirectCast(m_value, Boolean)
      End Get
    End Property

    ''' <summary>
    ''' String output value.
    ''' </summary>
    Public ReadOnly Property [String]() As String
      Get
        Return DirectCast(m_value, String)
      End Get
    End Property

    ''' <summary>
    ''' DateTime output value.
    ''' </summary>
    Public ReadOnly Property [DateTime]() As Date
      Get
        Return DirectCast(m_value, Date)
      End Get
    End Property

    ''' <summary>
    ''' Point3d output value.
    ''' </summary>
    Public ReadOnly Property Point() As Point3d
      Get
        ' Unboxing to the structure requires that m_value actually holds a Point3d. Any other kind
        ' throws InvalidCastException.
        Return CType(m_value, Point3d)
      End Get
    End Property

    ''' <summary>
    ''' Vector3d output value.
    ''' </summary>
    Public ReadOnly Property [Vector]() As Vector3d
      Get
        Return CType(m_value, Vector3d)
      End Get
    End Property

    ''' <summary>
    ''' Plane output value.
    ''' </summary>
    Public ReadOnly Property Plane() As Plane
      Get
        Return CType(m_value, Plane)
      End Get
    End Property

    ''' <summary>
    ''' Plain object output value.
    ''' </summary>
    Public ReadOnly Property [Object]() As Object
      Get
        ' Returns the raw stored value without regard to kind. The & fallback relies on this to
        ' format any pair of operands.
        Return m_value
      End Get
    End Property

#End Region

  End Class

End Namespace
