' Wraps a .NET string as Grasshopper data, where null is a distinct, invalid state that is kept
' through casting and serialization. Any non-null object can be cast into it by its ToString text.
' As quick-cast data it reports the text type: it hashes, compares and measures edit distance
' against other quick-cast values, and throws on every non-text conversion. A nested proxy lets
' the property grid set the text directly and shows its length and whether it spans several lines.
Imports System.ComponentModel
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' String wrapper class.
  ''' </summary>
  Public Class GH_String
    Inherits GH_Goo(Of System.String)
    Implements IGH_QuickCast
    '''<summary>
    ''' Wraps a new instance of a System.String.
    '''</summary>
    Public Sub New()
      ' The default value is an empty string, not Nothing, so a new instance is valid.
      Me.New(String.Empty)
    End Sub
    ''' <summary>
    ''' Wraps a System.String constant.
    ''' </summary>
    ''' <param name="str"></param>
    Public Sub New(ByVal str As System.String)
      m_value = str
    End Sub
    ''' <summary>
    ''' Create a copy of a GH_String.
    ''' This is a reference copy constructor.
    ''' </summary>
    ''' <param name="other"></param>
    Public Sub New(ByVal other As GH_String)
      ' Strings are immutable in .NET, so sharing the reference behaves like a copy.
      m_value = other.m_value
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateString()
    End Function
    Public Function DuplicateString() As GH_String
      Return New GH_String(Me)
    End Function

#Region "properties"
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Only Nothing is invalid, and an empty string counts as valid.
        Return (Not m_value Is Nothing)
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        If m_value Is Nothing Then Return "String is a null reference."
        Return (String.Empty)
      End Get
    End Property

    Public Overrides Function ToString() As System.String
      If m_value Is Nothing Then Return (String.Empty)
      Return (m_value)
    End Function
    Public Overrides ReadOnly Property TypeDescription() As System.String
      Get
        Return ("A Unicode textual String")
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As System.String
      Get
        Return ("String")
      End Get
    End Property
#End Region

#Region "casting"
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      If (source Is Nothing) Then
        Return (False)
      End If

      If (TypeOf source Is GH_String) Then
        Me.m_value = DirectCast(source, GH_String).m_value

      Else
        ' Every non-null source succeeds here through its ToString text. For example, a number
        ' becomes its formatted digits, so this cast never rejects a non-null input.
        Me.m_value = source.ToString()
      End If

      Return (True)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If (Me.m_value Is Nothing) Then
        Return (False)
      End If

      ' This accepts T of String or any type a string can be assigned to, such as Object.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_string)) Then

        Dim ptr As Object = m_value
        target = DirectCast(ptr, T)
        Return (True)
      End If

      Return (False)
    End Function
#End Region

#Region "casts"

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.text
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Nothing hashes to 0, the same fallback used for the null case in QC_Distance below.
      If m_value Is Nothing Then Return 0
      Return m_value.GetHashCode()
    End Function
    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance

      Select Case other.QC_Type
        Case GH_QuickCastType.text
          'Compute Levenshtein distance
          Dim txtA As String = If(m_value, String.Empty)
          Dim txtB As String = If(other.QC_Text, String.Empty)
          Dim d1 As Integer = GH_StringMatcher.LevenshteinDistance(txtA, txtB)
          ' The distance is averaged with a case-insensitive distance, so a difference only in
          ' case counts as half an edit. For example, "Cat" against "cat" gives d1 = 1 and d2 = 0,
          ' so the result is 0.5.
          Dim d2 As Integer = GH_StringMatcher.LevenshteinDistance(txtA.ToUpperInvariant, txtB.ToUpperInvariant)
          Return 0.5 * (d1 + d2)

        Case Else
          ' Other quick-cast types are compared through their text form. The new GH_String has the
          ' text type, so the recursive call takes the first branch and does not recurse again.
          Return QC_Distance(New GH_String(other.QC_Text()))
      End Select

    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Throw New InvalidCastException("GH_String cannot be cast to System.Boolean")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("GH_String cannot be cast to Grasshopper.Kernel.Types.Complex")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New InvalidCastException("GH_String cannot be cast to System.Int32")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("GH_String cannot be cast to System.Double")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return m_value
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Point3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("GH_String cannot be cast to System.Drawing.Color")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Values of different quick-cast types are ordered by their type first, and text is compared
      ' with text only when the types match.
      If QC_Type <> other.QC_Type Then Return QC_Type.CompareTo(other.QC_Type)
      ' String.CompareTo compares by the current culture, so the order can differ between
      ' cultures.
      Return m_value.CompareTo(other.QC_Text)
    End Function

#End Region

#Region "IO"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      If (m_value Is Nothing) Then
        ' A flag is written before the text so that Nothing and an empty string stay distinct
        ' after a save and reload.
        writer.SetBoolean("null_string", True)

      Else
        writer.SetBoolean("null_string", False)
        writer.SetString("string", m_value)
      End If

      Return (True)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' The flag is read first, and the string key is read only when the flag says a value was
      ' written.
      If (reader.GetBoolean("null_string")) Then
        m_value = Nothing

      Else
        m_value = reader.GetString("string")
      End If

      Return (True)
    End Function
#End Region

#Region "proxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_String)

      Public Sub New(ByVal Value As GH_String)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return (True)
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As System.String) As Boolean
        ' Nothing becomes an empty string, so typed input always succeeds and never makes the
        ' value invalid.
        If ([in] Is Nothing) Then [in] = System.String.Empty
        Owner.Value = [in]
        Return (True)
      End Function

      <Description("Number of characters")> _
      <Category("Misc")> _
      Public ReadOnly Property Length() As Integer
        Get
          If (System.String.IsNullOrEmpty(Owner.Value)) Then Return (0)
          Return (Owner.Value.Length)
        End Get
      End Property
      <Description("True if the string contains newline characters")> _
      <Category("Misc")> _
      Public ReadOnly Property MultiLine() As Boolean
        Get
          If (System.String.IsNullOrEmpty(Owner.Value)) Then Return (False)
          ' The value counts as multi-line if it holds a carriage return or a line feed anywhere.
          If (Owner.Value.Contains(Chr(13))) Then Return (True)
          If (Owner.Value.Contains(Chr(10))) Then Return (True)
          If (Owner.Value.Contains(Environment.NewLine)) Then Return (True)
          Return (False)
        End Get
      End Property
    End Class
#End Region
  End Class
End Namespace
