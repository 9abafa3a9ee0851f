' Wraps a single double as Grasshopper data, with a widening conversion to Double that maps a
' Nothing instance to NaN. NaN marks an invalid value, and the editor proxy uses NaN to record a
' parse failure. The proxy turns typed text into a value through the expression parser. It shows
' the value in several read-only formats, and its Double.IsNaN and IsInfinity calls on the owner
' rely on that widening conversion.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions

Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Grasshopper data type for double-precision floating point numbers.
''' </summary>
Partial Public Class GH_Number
    Inherits GH_Goo

#Region " Construction "
  ''' <summary>
  ''' Creates a new instance and sets the value to zero.
  ''' </summary>
  Public Sub New()
    m_number = 0
  End Sub
  ''' <summary>
  ''' Creates a new instance and sets the value to <paramref name="nNumber"/>.
  ''' </summary>
  ''' <param name="nNumber"></param>
  Public Sub New(ByVal nNumber As Double)
    m_number = nNumber
  End Sub
#End Region

#Region " Methods "
  Public Overrides Function Duplicate() As IGH_Goo
    Return Me.DuplicateNumber
  End Function
  Public Function DuplicateNumber() As GH_Number
    Return New GH_Number(m_number)
  End Function
#End Region

  ''' <summary>
  ''' A Nothing instance becomes NaN instead of raising an error, so callers that test for NaN also
  ''' catch a missing number.
  ''' </summary>
  Public Shared Widening Operator CType(ByVal [in] As GH_Number) As Double
    If ([in] Is Nothing) Then Return Double.NaN
    Return [in].Value
  End Operator

  Public Overrides Function EmitProxy() As IGH_GooProxy
    Return New GH_NumberProxy(Me)
  End Function

  Public Property Value() As Double
    Get
      Return m_number
    End Get
    Set(ByVal value As Double)
      m_number = value
    End Set
  End Property

  ''' <summary>
  ''' Infinities count as valid; only NaN is rejected.
  ''' </summary>
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      Return Not Double.IsNaN(m_number)
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return GH_Format.FormatDouble(m_number)
  End Function

  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "A double-precision, floating point number"
    End Get
  End Property

  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "Number"
    End Get
  End Property

  ''' <summary>
  ''' The conversion writes straight into m_number through the ByRef argument, and its success flag
  ''' is returned as is.
  ''' </summary>
  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    Return GH_Convert.ToDouble(source, m_number, GH_Conversion.Both)
  End Function

  ''' <summary>
  ''' Only double and single targets are supported. The single path narrows precision, and values
  ''' beyond the single range cannot be kept exactly.
  ''' </summary>
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

    If GetType(T).IsAssignableFrom(GH_TypeLib.t_double) Then
      target = DirectCast(DirectCast(m_number, Object), T)
      Return True
    End If

    If GetType(T).IsAssignableFrom(GH_TypeLib.t_single) Then
      target = DirectCast(CType(CSng(m_number), Object), T)
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' The key "number" must match the one read in Read.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    writer.SetDouble("number", m_number)
    Return True
  End Function

  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    m_number = reader.GetDouble("number")
    Return True
  End Function

  ''' <summary>
  ''' Double.CompareTo orders NaN before every number and treats two NaNs as equal.
  ''' </summary>
  Public Function CompareTo(ByVal other As GH_Number) As Integer
    Return m_number.CompareTo(other.m_number)
  End Function

  Public Class GH_NumberProxy
    Inherits GH_GooProxy(Of GH_Number)

    Public Sub New(ByVal Value As GH_Number)
      MyBase.New(Value)
    End Sub

    Public Overrides ReadOnly Property IsParsable() As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Every failure path sets the owner to NaN before returning False: a Nothing result, a
    ''' non-numeric result, or an exception. A failed edit therefore leaves the number invalid
    ''' rather than unchanged.
    ''' </summary>
    Public Overrides Function FromString(ByVal [in] As String) As Boolean
      [in] = GH_ExpressionSyntaxWriter.RewriteForEvaluator([in])
      Dim num As GH_ExpressionParser = New GH_ExpressionParser
      Dim result As Boolean = False

      Try
        Dim parsed As IGH_ParserVariant = num.Evaluate([in])
        If (parsed Is Nothing) Then
          MyBase.m_owner.Value = Double.NaN
          result = False
          Return result
        End If

        If parsed.IsNumeric Then
          MyBase.m_owner.Value = parsed.VariantToDouble
          result = True
          Return result
        End If

        MyBase.m_owner.Value = Double.NaN
        result = False
        Return result
      Catch e As Exception
        MyBase.m_owner.Value = Double.NaN
        result = False
      End Try

      Return result
    End Function

    ''' <summary>
    ''' The special names are chosen only on exact equality, so a value that merely rounds to pi
    ''' still prints as digits.
    ''' </summary>
    Public Overrides Function ToString() As String
      If Double.IsPositiveInfinity(MyBase.m_owner) Then
        Return String.Format("{0}", Double.PositiveInfinity)
      End If

      If Double.IsNegativeInfinity(MyBase.m_owner) Then
        Return String.Format("{0}", Double.NegativeInfinity)
      End If

      If Double.IsNaN(MyBase.m_owner) Then
        Return String.Format("{0}", Double.NaN)
      End If

      ' Double.Epsilon is the smallest positive double, not a rounding tolerance.
      If (MyBase.m_owner.Value = Double.Epsilon) Then
        Return "Epsilon"
      End If

      If (MyBase.m_owner.Value = Math.PI) Then
        Return "Pi"
      End If

      If (MyBase.m_owner.Value = Math.E) Then
        Return "e"
      End If

      Return MyBase.m_owner.ToString
    End Function

    <System.ComponentModel.Description("The scientific numeric format of the value"), _
     System.ComponentModel.Category("Format"), _
     System.ComponentModel.DisplayName("Scientific notation")> _
    Public ReadOnly Property FormatScientific() As String
      Get
        If Double.IsPositiveInfinity(MyBase.m_owner) Then
          Return "Positive Infinity"
        End If

        If Double.IsNegativeInfinity(MyBase.m_owner) Then
          Return "Negative Infinity"
        End If

        If Double.IsNaN(MyBase.m_owner) Then
          Return "NaN"
        End If

        Return String.Format("{0:E}", MyBase.m_owner.Value)
      End Get
    End Property

    ''' <summary>
    ''' NaN fails all three comparisons and falls through to "unspecified".
    ''' </summary>
    <System.ComponentModel.Description("The sign of the number"), _
     System.ComponentModel.Category("Format")> _
    Public ReadOnly Property Sign() As String
      Get
        If (MyBase.m_owner.Value = 0) Then
          Return "no sign"
        End If

        If (MyBase.m_owner.Value > 0) Then
          Return "positive"
        End If

        If (MyBase.m_owner.Value < 0) Then
          Return "negative"
        End If

        Return "unspecified"
      End Get
    End Property

    ''' <summary>
    ''' Rounds to 12 decimals before round-trip formatting to hide binary noise. Example: 0.1 + 0.2
    ''' is stored as 0.30000000000000004, rounds to 0.3 and shows "0.3".
    ''' </summary>
    <System.ComponentModel.DisplayName("Number"), _
     System.ComponentModel.Category("Format"), _
     System.ComponentModel.Description("Number")> _
    Public ReadOnly Property Number() As String
      Get
        If Double.IsNaN(MyBase.m_owner.Value) Then
          Return Me.ToString
        End If

        Dim num As Double = MyBase.m_owner
        num = Math.Round((num), 12)
        Return String.Format("{0:R}", num)
      End Get
    End Property
  End Class
End Class
End Namespace
