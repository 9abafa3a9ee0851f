Imports System.ComponentModel
Imports Rhino.Geometry
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Defines a text value for grasshopper solutions.
''' </summary>
Public Class GH_String
  Inherits GH_Goo(Of String)
  Implements IGH_QuickCast

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new string goo.
    ''' </summary>
    ''' <remarks>String is empty.</remarks>
  Public Sub New()
  End Sub

    ''' <summary>
    ''' Initializes a new string goo with a given input.
    ''' </summary>
    ''' <param name="str">String intput.</param>
  Public Sub New(str As String)
    MyBase.New(str)
  End Sub

    ''' <summary>
    ''' Duplicates a string goo.
    ''' </summary>
    ''' <param name="other">Other string goo to duplicate from.</param>
    ''' <remarks>Other must not be null.</remarks>
  Public Sub New(other As GH_String)
    MyBase.New(other.m_value)
  End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Duplicates the string goo.
    ''' </summary>
    ''' <returns>String duplicate.</returns>
  Public Overrides Function Duplicate() As IGH_Goo
    Return DuplicateString()
  End Function

    ''' <summary>
    ''' Duplicates the string goo.
    ''' </summary>
    ''' <returns>String duplicate.</returns>
  Public Function DuplicateString() As GH_String
    Return New GH_String(Me)
  End Function

    ''' <summary>
    ''' Tests if the string goo is null.
    ''' </summary>
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      Return Not (m_value Is Nothing)
    End Get
  End Property

    ''' <summary>
    ''' Gets the reason the goo may be invalid.
    ''' </summary>
  Public Overrides ReadOnly Property IsValidWhyNot() As String
    Get
      If (m_value Is Nothing) Then Return "String is a null reference."
      Return String.Empty
    End Get
  End Property

    ''' <summary>
    ''' Converts the string goo to a String.
    ''' </summary>
    ''' <returns>String value.</returns>
  Public Overrides Function ToString() As String
    If (m_value Is Nothing) Then Return String.Empty
    Return m_value
  End Function

    ''' <summary>
    ''' Character string denoting this type.
    ''' </summary>
  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "A piece of text"
    End Get
  End Property

    ''' <summary>
    ''' Gets the display type name of this data type.
    ''' </summary>
  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "Text"
    End Get
  End Property

    ''' <summary>
    ''' Casts a string and string goo to this string goo.
    ''' </summary>
    ''' <param name="source">Source object.</param>
    ''' <returns>True on success, false on failure.</returns>
  Public Overrides Function CastFrom(source As Object) As Boolean
    ' Null input fails and leaves the current value unchanged.
    If (source Is Nothing) Then Return False

    ' A GH_String is copied by its field, so a null string stays null. Its ToString would have
    ' turned null into an empty string.
    If (TypeOf source Is GH_String) Then
      m_value = DirectCast(source, GH_String).m_value
    Else
      ' Every other non-null object succeeds through its own ToString, e.g. the integer 5 becomes
      ' "5".
      m_value = source.ToString
    End If

    Return True
  End Function

    ''' <summary>
    ''' Casts this string goo to a target system.
    ''' </summary>
    ''' <param name="target">Target type.</param>
    ''' <returns>True on success, false on failure.</returns>
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    ' A null string cannot be cast. Otherwise T must accept GH_TypeLib.t_string.
    If (m_value Is Nothing) Then Return False

    If (GetType(T).IsAssignableFrom(GH_TypeLib.t_string)) Then
      target = DirectCast(DirectCast(m_value, Object), T)
      Return True
    End If

    Return False
  End Function
#End Region

#Region "IGH_QuickCast Implementation"

    ''' <summary>
    ''' Quickcast type
    ''' </summary>
    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
    Get
      Return GH_QuickCastType.text
    End Get
    End Property

    ''' <summary>
    ''' Hash code of the goo
    ''' </summary>
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
        If (m_value Is Nothing) Then Return 0
        Return m_value.GetHashCode
    End Function

    ''' <summary>
    ''' Distance to other quickcast
    ''' </summary>
    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
        Dim dA, dB As Integer
        Select Case other.QC_Type
            Case GH_QuickCastType.text
                dA = GH_StringMatcher.LevenshteinDistance(m_value, other.QC_Text)
                dB = GH_StringMatcher.LevenshteinDistance(If(m_value, String.Empty).ToUpperInvariant, If(other.QC_Text, String.Empty).ToUpperInvariant)
                ' Case-sensitive and case-insensitive distances are averaged, so a difference only
                ' in case counts half. For example, "abc" against "ABC" gives dA = 3, dB = 0,
                ' distance 1.5.
                Return 0.5 * (dA + dB)
            Case Else
                ' Any other quick-cast is compared through its text form. The new GH_String is of
                ' text type, so the recursive call ends in the first case.
                Return QC_Distance(New GH_String(other.QC_Text))
        End Select
    End Function

    ''' <summary>
    ''' Boolean representation
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.ComponentModel.Browsable(False)> Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
        ' Text has no boolean, number, point, vector, colour, matrix or interval form in
        ' quick-casting. These members always throw and are hidden from the editor and the
        ' property grid.
        Throw New InvalidCastException("GH_String cannot be cast to System.Boolean")
    End Function

    ''' <summary>
    ''' Complex number representation
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.ComponentModel.Browsable(False)> Public Function QC_Complex() As Grasshopper.Kernel.Types.Complex Implements IGH_QuickCast.QC_Complex
        Throw New InvalidCastException("GH_String cannot be cast to Grasshopper.Kernel.Types.Complex")
    End Function

    ''' <summary>
    ''' Matrix representation
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.ComponentModel.Browsable(False)> Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
        Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Matrix")
    End Function

    ''' <summary>
    ''' Integer representation
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.ComponentModel.Browsable(False)> Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
        Throw New InvalidCastException("GH_String cannot be cast to System.Int32")
    End Function

    ''' <summary>
    ''' Double representation
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.ComponentModel.Browsable(False)> Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
        Throw New InvalidCastException("GH_String cannot be cast to System.Double")
    End Function

    ''' <summary>
    ''' String representation
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.ComponentModel.Browsable(False)> Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
        Return m_value
    End Function

    ''' <summary>
    ''' Point3d representation
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.ComponentModel.Browsable(False)> Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
        Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Point3d")
    End Function

    ''' <summary>
    ''' Vector3d representation
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.ComponentModel.Browsable(False)> Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
        Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Vector3d")
    End Function

    ''' <summary>
    ''' Color representation
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.ComponentModel.Browsable(False)> Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
        Throw New InvalidCastException("GH_String cannot be cast to System.Drawing.Color")
    End Function

    ''' <summary>
    ''' Interval representation
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.ComponentModel.Browsable(False)> Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
        Throw New InvalidCastException("GH_String cannot be cast to Rhino.Geometry.Interval")
    End Function

    ''' <summary>
    ''' Comparison to other quickcast
    ''' </summary>
    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
        ' Values of different quick-cast types are ordered by the type's enum value before their
        ' text is ever compared.
        If QC_Type <> other.QC_Type Then Return QC_Type.CompareTo(other.QC_Type)
        ' String.Compare compares using the current culture.
        Return String.Compare(m_value, other.QC_Text)
    End Function

#End Region

#Region ":: serialization"

    ''' <summary>
    ''' Writes the string goo to a stream.
    ''' </summary>
    ''' <param name="writer">Writer to write to.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' The flag is always written, and the "string" entry only for non-null text. This keeps a
        ' null string apart from an empty one after saving and loading.
        If (m_value Is Nothing) Then
            writer.SetBoolean("null_string", True)
        Else
            writer.SetBoolean("null_string", False)
            writer.SetString("string", m_value)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Reads the string goo from a stream read.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        ' "string" is only read when the flag says the text was not null, matching Write.
        If (reader.GetBoolean("null_string")) Then
            m_value = Nothing
        Else
            m_value = reader.GetString("string")
        End If
        Return True
    End Function
#End Region

#Region "Grasshopper Proxy"
    ''' <summary>
    ''' Proxy class enabling the GH String
    ''' </summary>
    Public Overrides Function EmitProxy() As IGH_GooProxy
        Return New GH_Proxy(Me)
    End Function
    ''' <summary>
    ''' Required class that represents the proxy to the script
    ''' </summary>
    Private Class GH_Proxy
        Inherits GH_GooProxy(Of GH_String)
        ''' <summary>
        ''' Creates a New instance.
        ''' </summary>
        Public Sub New(Value As GH_String)
            MyBase.New(Value)
        End Sub

        ''' <summary>
        ''' Indicate the GH proxy string is parsable
        ''' </summary>
        Public Overrides ReadOnly Property IsParsable As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Only requires the input string to be present,
        ''' (but potentially a null string)
        ''' </summary>
        Public Overrides Function FromString([in] As String) As Boolean
            '' Make null strings "empty strings"
            If ([in] Is Nothing) Then [in] = String.Empty

            ''Assign it to our quark
            Owner.Value = [in]

            ''Return value indicates success
            Return True
        End Function
        ''' <summary>
        ''' Assign properties for GH for the proxy UI
        ''' </summary>
        <CategoryAttribute("Misc"), DescriptionAttribute("Number of characters")>
        Public ReadOnly Property Length As Integer
            Get
                ' A null string counts as zero characters.
                If String.IsNullOrEmpty(Owner.Value) Then Return 0
                Return Owner.Value.Length
            End Get
        End Property
        ''' <summary>
        ''' Determine if multiline
        ''' </summary>
        <CategoryAttribute("Misc"), DescriptionAttribute("True if the text contains newline characters")>
        Public ReadOnly Property MultiLine As Boolean
            Get
                If String.IsNullOrEmpty(Owner.Value) Then Return False
                ' A lone carriage return or a lone line feed is enough to count as multiline.
                If Owner.Value.Contains(ControlChars.Cr) Then Return True
                If Owner.Value.Contains(ControlChars.Lf) Then Return True
                If Owner.Value.Contains(Environment.NewLine) Then Return True
                Return False
            End Get
        End Property
    End Class
#End Region

End Class

End Namespace
