Imports System.ComponentModel


Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Represents a String wrapper in Grasshopper.
  ''' </summary>
  Public Class GH_String

    Inherits GH_Goo(Of String)
    Implements IGH_QuickCast



#Region " Conversion Methods "

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_String"/> class
    ''' with an empty value.
    ''' </summary>
    Public Sub New()

      MyBase.New()

    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_String"/> class
    ''' with a given value.
    ''' </summary>
    Public Sub New(ByVal str As String)

      MyBase.New(str)

    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_String"/> class
    ''' by duplicating another instance.
    ''' </summary>
    Public Sub New(ByVal other As GH_String)
      ' Strings are immutable, so sharing the reference is as good as a copy.
      MyBase.New(other.m_value)
    End Sub

    ''' <summary>
    ''' Creates a duplicate of this Goo instance.
    ''' </summary>
    ''' <returns>A complete duplicate of this instance.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateString
    End Function

    ''' <summary>
    ''' Creates an Object copy of this Goo instance.
    ''' </summary>
    ''' <returns>GH_String GH_String class</returns>
    Public Function DuplicateString() As GH_String
      Return New GH_String(Me)
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets a value indicating whether or not this Goo is valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Only Nothing is invalid. An empty string is valid text.
        Return Me.m_value IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' Gets a string describing the validity of this Goo.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If (Me.m_value Is Nothing) Then Return "String is a null reference."
        Return String.Empty
      End Get
    End Property

    ''' <summary>
    ''' Gets the string representation of the current value.
    ''' </summary>
    Public Overrides Function ToString() As String
      ' A null value prints as an empty string, so ToString never returns Nothing.
      If (Me.m_value Is Nothing) Then Return String.Empty
      Return Me.m_value
    End Function

    ''' <summary>
    ''' Gets a nicely formatted type name for the current instance.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A piece of text"
      End Get
    End Property

    ''' <summary>
    ''' Gets a nicely formatted type name for the current instance.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Text"
      End Get
    End Property

#End Region

#Region " Casting Methods "

    ''' <summary>
    ''' Attempts to cast a value to the current class.
    ''' </summary>
    ''' <param name="source">The source object that will be cast to the current internal value type.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean

      ' Nothing cannot be cast. The current value is left untouched.
      If (source Is Nothing) Then Return False

      ' The raw value is copied so that a null inner string stays null. Going through ToString
      ' would turn it into an empty string.
      If TypeOf source Is GH_String Then
        Me.m_value = CType(source, GH_String).m_value
      Else
        ' Any other non-null object becomes its ToString text, so this branch never fails.
        Me.m_value = source.ToString
      End If
      Return True

    End Function

    ''' <summary>
    ''' Attempts to cast the internal value of the current class to the output target.
    ''' </summary>
    ''' <param name="target">The target object reference to store the converted value.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If (Me.m_value Is Nothing) Then Return False

      ' This succeeds for String and for any type a String is assignable to, such as Object.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_string) Then
        Dim box As Object = Me.m_value
        target = CType(box, T)
        Return True

      End If

      Return False

    End Function

#End Region

#Region " IQuickCast Members "

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.text
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Assumes a non-null value.
      Return Me.m_value.GetHashCode()
    End Function

    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance

      Select Case other.QC_Type

        Case GH_QuickCastType.text

          ' Both the case-sensitive and the case-insensitive distances are taken, and the result
          ' is their mean.
          Dim dist1 = GH_StringMatcher.LevenshteinDistance(Me.m_value, other.QC_Text)
          Dim dist2 = GH_StringMatcher.LevenshteinDistance(Me.m_value.ToUpperInvariant(), other.QC_Text.ToUpperInvariant())
          ' In VB "/" is floating division, so 1 / 2 is 0.5 and not 0. For example, "Abc" against
          ' "abc" gives dist1 = 1 and dist2 = 0, so the result is 0.5.
          Return 1 / 2 * (dist1 + dist2)

        Case Else
          ' Non-text values are compared by their text form. The new GH_String lands in the text
          ' case above.
          Return Me.QC_Distance(New GH_String(other.QC_Text))

      End Select
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Text supports only QC_Text. Every other quick cast throws, so callers should check QC_Type
      ' first.
      Throw New InvalidCastException("GH_String cannot be cast to System.Boolean")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("GH_String cannot be cast to Grasshopper.Kernel.Types.Complex")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Matrix")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New InvalidCastException("GH_String cannot be cast to System.Int32")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("GH_String cannot be cast to System.Double")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return Me.m_value
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Point3d")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Vector3d")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("GH_String cannot be cast to System.Drawing.Color")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo

      ' Values of different quick-cast types are ordered by their type's enum value before any
      ' content is compared.
      If (Me.QC_Type <> other.QC_Type) Then
        Return Me.QC_Type.CompareTo(other.QC_Type)
      End If

      ' String.CompareTo uses a culture-sensitive comparison in the current culture.
      Return Me.m_value.CompareTo(other.QC_Text())


    End Function

#End Region

#Region " I/O Methods "

    ''' <summary>
    ''' Writes the contents of this data structure to a GH_IWriter interface.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' A flag is written so that Read can tell Nothing apart from an empty string. When the flag
      ' is set, no "string" entry is written.
      If (Me.m_value Is Nothing) Then
        writer.SetBoolean("null_string", True)
      Else
        writer.SetBoolean("null_string", False)
        writer.SetString("string", Me.m_value)
      End If
      Return True
    End Function
    ''' <summary>
    ''' Reads the contents of this class from a GH_IReader interface.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean

      ' The flag is read first. The "string" entry exists only when the flag is False.
      If reader.GetBoolean("null_string") Then
        Me.m_value = Nothing
      Else
        Me.m_value = reader.GetString("string")
        ' Null and empty text are stored as read. Only non-empty text passes through FixNewlines.
        If Not String.IsNullOrEmpty(Me.m_value) Then
          Me.m_value = Grasshopper.Utility.FixNewlines(Me.m_value)
        End If
      End If

      Return True
    End Function

#End Region

#Region " Proxy Methods "

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_String)

      Public Sub New(ByVal Value As GH_String)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        ' Nothing from the editor becomes an empty string, so UI edits never produce an invalid
        ' value.
        If ([in] Is Nothing) Then [in] = String.Empty

        Me.Owner.Value = [in]
        Return True
      End Function

      ''' <summary>
      ''' Gets the number of text indices.
      ''' </summary>
      <Description("Number of characters")>
      <CategoryAttribute("Misc")>
      Public ReadOnly Property Length As Integer
        Get
          ' Both a null value and an empty value report 0.
          If String.IsNullOrEmpty(Me.Owner.Value) Then Return 0
          Return Me.Owner.Value.Length
        End Get
      End Property

      ''' <summary>
      ''' Indicatres whether the string contains newlines.
      ''' </summary>
      <Description("True if the text contains newline characters")>
      <CategoryAttribute("Misc")>
      Public ReadOnly Property MultiLine As Boolean
        Get
          If String.IsNullOrEmpty(Me.Owner.Value) Then Return False

          ' CR and LF are checked separately, so a lone CR, a lone LF or a CRLF pair all count as
          ' multi-line.
          If Me.Owner.Value.Contains(Microsoft.VisualBasic.vbCr) Then Return True
          If Me.Owner.Value.Contains(Microsoft.VisualBasic.vbLf) Then Return True
          If Me.Owner.Value.Contains(Environment.NewLine) Then Return True

          Return False
        End Get
      End Property


    End Class

#End Region

  End Class

End Namespace
