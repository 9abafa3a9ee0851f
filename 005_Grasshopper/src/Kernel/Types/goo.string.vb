' Wraps a String as a Grasshopper data item, providing validity checks, casting, quick-cast
' comparison and distance, persistence and a text-editing proxy. Nothing is the only invalid
' state; empty text counts as valid. On the quick-cast side the value is exposed only as text, and
' every other target throws InvalidCastException, so distances to other kinds go through the other
' item's QC_Text. Serialization records null separately from the text, so both Nothing and empty
' text survive a save and load.
Imports GH_IO.Serialization
Imports System.ComponentModel
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
    ''' <summary>
    ''' 定义一个文本字符串的实体对象.
    ''' </summary>
    Public Class GH_String
        Inherits GH_Goo(Of String)
        Implements IGH_QuickCast

#Region "construction"
        ''' <summary>
        ''' 初始化一个新的空文本字符串.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' 用一个指定的文本来初始化一个新的文本实例
        ''' </summary>
        ''' <param name="str"></param>
        Public Sub New(ByVal str As String)
            MyBase.New(str)
        End Sub

        ''' <summary>
        ''' 从另一个文本实例创建一个复本
        ''' </summary>
        ''' <param name="other"></param>
        Public Sub New(ByVal other As GH_String)
            ' other must not be Nothing; .NET strings are immutable, so the two instances' text
            ' cannot affect each other.
            MyBase.New(other.m_value)
        End Sub

        Public Overrides Function Duplicate() As IGH_Goo
            Return DuplicateString()
        End Function
        Public Function DuplicateString() As GH_String
            Return New GH_String(Me)
        End Function
#End Region

#Region ":: properties [overrides]"
        ''' <summary>
        ''' 检查文本是否有效，文本必须不为空值引用.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                ' Only Nothing is invalid; an empty string passes, and IsValidWhyNot returns an
                ' empty message for it.
                Return (m_value IsNot Nothing)
            End Get
        End Property
        ''' <summary>
        ''' 解释为什么文本无效.
        ''' </summary>
        Public Overrides ReadOnly Property IsValidWhyNot As String
            Get
                If (m_value Is Nothing) Then
                    Return ("字串为空值引用.")
                Else
                    Return (String.Empty)
                End If
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Nothing displays as empty text, so ToString never returns Nothing, even when IsValid
            ' is False.
            If (m_value Is Nothing) Then
                Return String.Empty
            Else
                Return m_value
            End If
        End Function
        Public Overrides ReadOnly Property TypeDescription As String
            Get
                Return "一段文本"
            End Get
        End Property
        Public Overrides ReadOnly Property TypeName As String
            Get
                Return ("Text")
            End Get
        End Property
#End Region

#Region ":: casting [overrides]"

        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            ' A null source fails and keeps the current text. Any other object succeeds, either by
            ' copying another GH_String's value or by taking the source's own ToString, so 42
            ' becomes "42".
            If (source Is Nothing) Then
                Return False
            End If
            If (TypeOf (source) Is GH_String) Then
                m_value = CType(source, GH_String).m_value
            Else
                m_value = source.ToString
            End If
            Return True
        End Function
        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            ' A null value cannot be cast. Otherwise T must accept a String, so T = String or
            ' Object succeeds and T = Integer fails without parsing the text.
            If (m_value Is Nothing) Then
                Return False
            End If
            If (GetType(T).IsAssignableFrom(GH_TypeLib.t_string)) Then
                Dim obj As Object = m_value
                target = CType(obj, T)
                Return True
            Else
                Return False
            End If
        End Function

#End Region

#Region ":: quick cast implementation"

        ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
            Get
                Return GH_QuickCastType.text
            End Get
        End Property
        Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
            ' Uses String.GetHashCode, which is case-sensitive, so "abc" and "ABC" usually hash
            ' differently even though QC_Distance treats them as close.
            Return m_value.GetHashCode
        End Function
        Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
            Select Case other.QC_Type
                Case GH_QuickCastType.text
                    ' Averages a case-sensitive and a case-insensitive edit distance, so a case
                    ' difference costs half: "Abc" to "abc" gives (1 + 0) / 2 = 0.5, while "abc"
                    ' to "abd" gives (1 + 1) / 2 = 1.
                    Dim distance1 As Integer = GH_StringMatcher.LevenshteinDistance(m_value, other.QC_Text())
                    Dim distance2 As Integer = GH_StringMatcher.LevenshteinDistance(m_value.ToUpperInvariant, other.QC_Text.ToUpperInvariant)
                    Return 0.5 * (distance1 + distance2)
                Case Else
                    ' Any other kind is turned into text through its QC_Text, and the call
                    ' recurses once into the text branch; an exception thrown by that QC_Text
                    ' propagates.
                    Return QC_Distance(New GH_String(other.QC_Text))
            End Select
        End Function

        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
            ' Text is not converted to other kinds here: every QC_ conversion except QC_Text
            ' throws InvalidCastException, even for text such as "12" that looks numeric.
            Throw New System.InvalidCastException("GH_String不能转换为System.Boolean")
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
            Throw New System.InvalidCastException("GH_String不能转换为Grasshopper.Kernel.Types.Complex")
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
            Throw New System.InvalidCastException("GH_String不能转换为Rhino.Geometry.Matrix")
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
            Throw New System.InvalidCastException("GH_String不能转换为System.Int32")
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
            Throw New System.InvalidCastException("GH_String不能转换为System.Double")
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
            Return m_value
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
            Throw New System.InvalidCastException("GH_String不能转换为Rhino.Geometry.Point3d")
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
            Throw New System.InvalidCastException("GH_String不能转换为Rhino.Geometry.Vector3d")
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
            Throw New System.InvalidCastException("GH_String不能转换为System.Drawing.Color")
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
            Throw New System.InvalidCastException("GH_String不能转换为Rhino.Geometry.Interval")
        End Function
        Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
            ' As with numbers, items of different kinds are ordered by their QC_Type values first;
            ' two texts are then compared with String.CompareTo, which is culture-sensitive rather
            ' than ordinal.
            If (Not (QC_Type = other.QC_Type)) Then
                Return QC_Type.CompareTo(other.QC_Type)
            Else
                Return m_value.CompareTo(other.QC_Text)
            End If
        End Function

#End Region

#Region "serialization [overrides]"
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            ' The null_string flag is always written so that Read can tell Nothing from empty
            ' text; the string key is written only for non-null text.
            If (m_value Is Nothing) Then
                writer.SetBoolean("null_string", True)
            Else
                writer.SetBoolean("null_string", False)
                writer.SetString("string", m_value)
            End If
            Return True
        End Function
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            ' Follows the flag written by Write, restoring Nothing without reading the string key.
            If (reader.GetBoolean("null_string")) Then
                m_value = Nothing
            Else
                m_value = reader.GetString("string")
                ' Only non-empty text goes through Utility.FixNewlines; empty text is kept as
                ' read.
                If (Not String.IsNullOrEmpty(m_value)) Then
                    m_value = Global.Grasshopper.Utility.FixNewlines(m_value)
                End If
            End If
            Return True
        End Function
#End Region

#Region ":: ghpython "
        Public Overrides Function EmitProxy() As IGH_GooProxy
            ' The proxy receives this instance, and its FromString writes back through
            ' Owner.Value.
            Return New GH_Proxy(Me)
        End Function
        ''' <summary>
        ''' Editing view of a GH_String: any input is accepted as text, and the read-only Length and
        ''' MultiLine properties summarise the owner's value.
        ''' </summary>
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
                ' Nothing becomes empty text, so editing through the proxy never produces the
                ' invalid null state and always reports success.
                If ([in] Is Nothing) Then
                    [in] = String.Empty
                End If
                Me.Owner.Value = [in]
                Return True
            End Function

            <DescriptionAttribute("Number of characters")>
            <CategoryAttribute("Misc")>
            Public ReadOnly Property Length As Integer
                Get
                    ' Nothing and empty text both give 0, which avoids reading Length on a null
                    ' value.
                    If (String.IsNullOrEmpty(Me.Owner.Value)) Then
                        Return 0
                    End If
                    Return Me.Owner.Value.Length()
                End Get
            End Property

            <DescriptionAttribute("True if the text contains newline characters")>
            <CategoryAttribute("Misc")>
            Public ReadOnly Property MultiLine As Boolean
                Get
                    ' A lone carriage return and a lone line feed each count as a line break, so
                    ' text using any of the common newline conventions reports True.
                    If (String.IsNullOrEmpty(Me.Owner.Value)) Then
                        Return False
                    End If
                    If (Me.Owner.Value.Contains(vbCr)) Then
                        Return True
                    End If
                    If (Me.Owner.Value.Contains(vbLf)) Then
                        Return True
                    End If
                    Return (If(Not Me.Owner.Value.Contains(Environment.NewLine), False, True))
                End Get
            End Property

        End Class
#End Region
    End Class

End Namespace
