' Wraps a System.Boolean as Grasshopper goo that is always valid, with casting, serialization, a
' text-editable proxy and the quick-cast interface. The quick-cast members map True to 1 and False
' to 0 and build the numeric, complex, point, vector, interval, matrix and color forms from that
' number. Comparisons and distances between booleans therefore reduce to 0/1 arithmetic. Casting
' in accepts only Boolean and GH_Boolean, while casting out defers entirely to CastToPriv.
Imports GH_IO.Serialization
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Boolean
    Inherits GH_Goo(Of Boolean)
    Implements IGH_QuickCast
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateBoolean()
    End Function
    ''' <summary>
    ''' Duplicates this instance.
    ''' </summary>
    ''' <returns>An exact copy of this instance.</returns>
    Public Function DuplicateBoolean() As GH_Boolean
      Return New GH_Boolean(Me)
    End Function
    ''' <summary>
    ''' Gets the valid-state of this instance (based on the internal Value) value).
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Every Boolean value is acceptable, so there is no invalid state to report.
        Return True
      End Get
    End Property
    Public Overrides Function ToString() As [String]
      ' Boolean.ToString gives "True" or "False", which QC_Text reuses.
      Return m_value.ToString()
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a boolean value (True/False)"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Boolean"
      End Get
    End Property

    ''' <summary>
    ''' Try to cast a System.Boolean or a GH_Boolean to a GH_Boolean.
    ''' </summary>
    ''' <param name="source">Arbitrary object to be cast.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Only a Boolean or a GH_Boolean is accepted. Numbers and text fail here and leave m_value
      ' unchanged.
      If source Is Nothing Then Return False

      If (TypeOf source Is Boolean) Then
        m_value = CType(source, Boolean)
        Return True
      End If

      If (TypeOf source Is GH_Boolean) Then
        m_value = CType(source, GH_Boolean).Value
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Try to cast to a supported type from a GH_Boolean.
    ''' </summary>
    ''' <param name="target">Target object to be casted into.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return CastToPriv(target)
    End Function

#Region "Custom Quick Casting"
    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        ' The flags declare which quick-cast forms this type offers: hashing, the interface
        ' itself, boolean casting and printf-style text.
        Return GH_QuickCastType.hash_bool Or GH_QuickCastType.iface_IGH_QuickCast Or GH_QuickCastType.cast_bool Or GH_QuickCastType.cast_printf
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' The wrapped Boolean is hashed directly, so equal flags give equal hashes.
      Return m_value.GetHashCode()
    End Function

    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      ' Both flags are turned into 0 or 1 and subtracted, so equal flags are 0 apart and differing
      ' flags are 1 apart in either order.
      Dim n As Double = (CDbl((QC_Bool()))) - (CDbl((other.QC_Bool())))
      Return Math.Abs(n)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> _
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return m_value
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> _
    Public Function QC_Complex() As System.Numerics.Complex Implements IGH_QuickCast.QC_Complex
      ' True maps to 1 + 0i and False to 0.
      Return If(m_value, System.Numerics.Complex.One, System.Numerics.Complex.Zero)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> _
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Return If(m_value, 1, 0)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> _
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return If(m_value, 1.0, 0.0)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> _
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      ' True is rendered as "[ True ]".
      Return "[ " & Me.ToString() & " ]"
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> _
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      ' The 0/1 number becomes the X coordinate, so True gives the point (1,0,0).
      Return New Rhino.Geometry.Point3d(QC_Num(), 0, 0)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> _
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Return New Rhino.Geometry.Vector3d(QC_Num(), 0, 0)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> _
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      ' QC_Int is only ever 0 or 1, so the modulo leaves it unchanged. True yields ARGB (0,1,1,1),
      ' a near-black color with zero alpha.
      Dim num As Integer = QC_Int() Mod 256
      Return System.Drawing.Color.FromArgb(0, num, num, num)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> _
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      ' True gives the interval from 1 to 0, and False gives the interval from 0 to 0.
      Return New Rhino.Geometry.Interval(QC_Num(), 0.0)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> _
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Dim num As Double = QC_Num()
      ' The 0/1 number is stored as the only entry of a 1 by 1 matrix.
      Dim mat As New Rhino.Geometry.Matrix(1, 1)
      mat(0, 0) = num
      Return mat
    End Function

    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' False sorts before True: equal flags give 0, True against False gives 1, and False against
      ' True gives -1.
      Dim a As Boolean = m_value
      Dim b As Boolean = other.QC_Bool()
      If a = b Then
        Return 0
      End If
      If a Then
        Return 1
      End If
      Return -1
    End Function
#End Region
    ''' <summary>
    ''' Serialize this instance to a Grasshopper Writer object.
    ''' </summary>
    ''' <param name="writer">Serialization writer.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Deserialize this instance from a Grasshopper Reader object.
    ''' </summary>
    ''' <param name="reader">Serialization reader.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Boolean)

      Public Sub New(goo As GH_Boolean)
        MyBase.New(goo)
      End Sub

      ''' <summary>
      ''' Signals that the proxy can rebuild its value from typed text through FromString.
      ''' </summary>
      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString([in] As String) As Boolean
        ' Boolean.TryParse accepts "True" or "False" in any case, with surrounding spaces. Other text
        ' is rejected.
        Dim parsed As Boolean
        If Not Boolean.TryParse([in], parsed) Then Return False
        ' The parsed flag is written straight into the field of the proxied goo.
        Value.m_value = parsed
        Return True
      End Function

      ''' <summary>
      ''' The input text is not used, and the proxy reports the current value's text, such as
      ''' "False".
      ''' </summary>
      Public Overrides Function MutateString([in] As String) As String
        Return Value.m_value.ToString()
      End Function

      <Description("Boolean flag")> _
      <Category("Properties")> _
      <DisplayName("Value")> _
      Public ReadOnly Property BooleanValue() As String
        Get
          If Not Valid Then Return IsValidWhyNot
          Return Value.m_value.ToString()
        End Get
      End Property

      ''' <summary>
      ''' The proxy always reports itself valid, since every Boolean value is.
      ''' </summary>
      Public Overrides ReadOnly Property Valid() As Boolean
        Get
          Return True
        End Get
      End Property
    End Class
  End Class
End Namespace
