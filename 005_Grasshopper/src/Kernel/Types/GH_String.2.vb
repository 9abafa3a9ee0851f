Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino

Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Defines a Grasshopper interface for dealing with text pieces.
  ''' </summary>
  Public Class GH_String
    Inherits GH_Goo(Of String)
    Implements IGH_QuickCast

#Region " Constructors "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_String" /> class.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_String" /> class with a specific string.
    ''' </summary>
    Public Sub New(str As String)
      MyBase.New(str)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_String" /> class with the same string
    ''' as the <paramref name="other" /> structure.
    ''' </summary>
    Public Sub New(other As GH_String)
      ' Strings are immutable, so sharing the reference gives an independent copy. This throws if
      ' other is Nothing.
      MyBase.New(other.m_value)
    End Sub

    ''' <summary>
    ''' Creates a deep duplicate of this <see cref="GH_String" />. 
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateString()
    End Function

    ''' <summary>
    ''' Creates a deep duplicate of this <see cref="GH_String" />. 
    ''' </summary>
    ''' <returns>The cloned <see cref="GH_String" />.</returns>
    Public Function DuplicateString() As GH_String
      Return New GH_String(Me)
    End Function
#End Region

#Region " Properties "
    ''' <summary>
    ''' Specifies whether this <see cref="GH_Goo" /> class contains valid data.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' An empty string is valid text; only a Nothing value is invalid.
        Return m_value IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' Gets a string that explains why <see cref="IsValid" /> might be false.
    ''' </summary>
    ''' <returns>
    ''' If the string is invalid, a description of the reason is returned. If the reason is not known,
    ''' <see cref="String.Empty" /> is returned.
    ''' If the string is valid, <see cref="String.Empty" /> is always returned.
    ''' </returns>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If m_value Is Nothing Then Return "String is a null reference."
        Return String.Empty
      End Get
    End Property

    ''' <summary>
    ''' Get the string content of this <see cref="GH_String" /> object.
    ''' </summary>
    Public Overrides Function ToString() As String
      ' Returns an empty string instead of Nothing, so callers can always use the result.
      If m_value Is Nothing Then Return String.Empty
      Return m_value
    End Function

    ''' <summary>
    ''' Gets a short, human readable description of this type of object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A piece of text"
      End Get
    End Property

    ''' <summary>
    ''' Gets a short, unique, human readable name of this type of object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Text"
      End Get
    End Property
#End Region

#Region " Casting "
    ''' <summary>
    ''' Cast from a native .NET System.String object to this <see cref="GH_String" /> object.
    ''' </summary>
    ''' <param name="source">Object to cast from. Object can be null.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Called when we need to cast from [source] to [Me]
      If source Is Nothing Then Return False

      ' A GH_String source passes on its value as is, even when that value is Nothing. Any other
      ' non-null object is converted through its own ToString.
      If TypeOf source Is GH_String Then
        m_value = CType(source, GH_String).m_value
      Else
        m_value = source.ToString
      End If

      Return True
    End Function

    ''' <summary>
    ''' Cast from this <see cref="GH_String" /> object to a target type.
    ''' </summary>
    ''' <param name="target">Variable to cast to. Target type must be accessible from Grasshopper.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' A Nothing value refuses every target type, including Object.
      If m_value Is Nothing Then Return False

      ' Called when we need to cast from [Me] to [target]
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_string) Then
        ' Going through Object lets VB convert to the generic T. The target receives the same
        ' string reference.
        Dim value As Object = m_value

        target = CType(value, T)
        Return True
      End If

      Return False
    End Function

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.text
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' This requires a non-null value. The hash is case-sensitive while QC_Distance is partly
      ' case-insensitive, so "a" and "A" hash differently but are 0.5 apart.
      Return m_value.GetHashCode
    End Function
    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance

      Select Case other.QC_Type

        Case GH_QuickCastType.text
          ' Compute case-sensitive and insensitive distance
          Dim sensitive As Integer = GH_StringMatcher.LevenshteinDistance(m_value, other.QC_Text)
          ' Both distances are averaged, so "Cat" against "cat" gives sensitive 1 and insensitive
          ' 0, a distance of 0.5. Case-only differences count half as much as other edits.
          Dim insensitive As Integer = GH_StringMatcher.LevenshteinDistance(m_value.ToUpperInvariant(), other.QC_Text.ToUpperInvariant())
          'Make the average of the results between sensitive and insensitive
          Return 0.5 * (sensitive + insensitive)

        Case Else
          ' Other quick-cast types are compared through their QC_Text. The recursion ends after
          ' one step because the new GH_String always reports the text type.
          Return QC_Distance(New GH_String(other.QC_Text))

      End Select

    End Function
    ''' <summary>
    ''' All QC_ members except QC_Text throw InvalidCastException, so callers must check QC_Type
    ''' before asking for a non-text value. They are hidden from code editors and property grids.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Throw New System.InvalidCastException("GH_String cannot be cast to System.Boolean")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New System.InvalidCastException("GH_String cannot be cast to Grasshopper.Kernel.Types.Complex")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New System.InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Matrix")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New System.InvalidCastException("GH_String cannot be cast to System.Int32")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New System.InvalidCastException("GH_String cannot be cast to System.Double")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return m_value
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      Throw New System.InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Point3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New System.InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      Throw New System.InvalidCastException("GH_String cannot be cast to System.Drawing.Color")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New System.InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo

      ' Values of different quick-cast types sort by the order of their type values. Only text
      ' against text reaches the string comparison.
      If Me.QC_Type <> other.QC_Type Then Return Me.QC_Type.CompareTo(other.QC_Type)
      ' String.CompareTo compares using the current culture, and QC_Text is available on other
      ' here because both sides are text.
      Return m_value.CompareTo(other.QC_Text)
    End Function
#End Region

#Region " Serialization "
    ''' <summary>
    ''' The null_string flag tells a Nothing value apart from an empty string, so both survive a
    ''' save and load. The "string" key is written only when the value is not Nothing.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      If m_value Is Nothing Then
        writer.SetBoolean("null_string", True)
      Else
        writer.SetBoolean("null_string", False)
        writer.SetString("string", m_value)
      End If
      Return True
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' When the flag is set, the "string" key is never read, because Write did not store it.
      If reader.GetBoolean("null_string") Then
        m_value = Nothing
      Else
        m_value = reader.GetString("string")
        ' Only non-empty text goes through FixNewlines; an empty string is kept as read.
        If Not String.IsNullOrEmpty(m_value) Then m_value = Grasshopper.Utility.FixNewlines(m_value)
      End If
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
#End Region

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_String)

      Public Sub New(Value As GH_String)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString([in] As String) As Boolean
        ' Panel input of Nothing is stored as an empty string, so editing through the proxy never
        ' produces a Nothing value and always succeeds.
        If [in] Is Nothing Then [in] = String.Empty
        Owner.Value = [in]
        Return True
      End Function

      <Description("Number of characters")>
      <Category("Misc")>
      Public ReadOnly Property Length As Integer
        Get
          ' A Nothing value reports length 0.
          If String.IsNullOrEmpty(Owner.Value) Then Return 0
          Return Owner.Value.Length
        End Get
      End Property

      <Description("True if the text contains newline characters")>
      <Category("Misc")>
      Public ReadOnly Property MultiLine As Boolean
        Get
          If String.IsNullOrEmpty(Owner.Value) Then Return False
          ' A lone CR and a lone LF each count, so CRLF, LF and CR line endings are all detected.
          If Owner.Value.Contains(vbCr) Then Return True
          If Owner.Value.Contains(vbLf) Then Return True
          If Owner.Value.Contains(Environment.NewLine) Then Return True
          Return False
        End Get
      End Property
    End Class

  End Class

End Namespace
