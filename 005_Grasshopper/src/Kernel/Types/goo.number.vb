' Wraps a Double as a Grasshopper data item, supplying validity checks, text display, casting to
' and from other values, and persistence. It also supplies the quick-cast operations that hash,
' compare, measure distance between and convert values across kinds. All state lives in the
' inherited m_value, and each method reads or replaces it directly. The nested proxy exposes the
' same value for editing as text and for display in a property grid, and it parses input back into
' the owner's Value.
Imports Grasshopper.Kernel.Types.Transforms
Imports GH_IO.Serialization
Imports System.ComponentModel
Imports Rhino.Geometry
Imports System

Namespace Grasshopper.Kernel.Types

    ''' <summary>
    ''' 定义一个数值的实体基类.
    ''' </summary>
    Public Class GH_Number
        Inherits GH_Goo(Of Double)
        Implements IGH_QuickCast

#Region "Construction"
        ''' <summary>
        ''' 初始化一个新的空的 GH_Number 实例.
        ''' 默认值为0.0.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' 用一个指定的浮点数值初始化一个新的 GH_Number 实例.
        ''' </summary>
        ''' <param name="number"></param>
        Public Sub New(ByVal number As Double)
            ' Stores the given value as is; NaN or an infinity is accepted here and is only
            ' reported later through IsValid.
            MyBase.New(number)
        End Sub

        ''' <summary>
        ''' 从另一个 GH_Number 实例创建一个复本.
        ''' </summary>
        ''' <param name="other"></param>
        Public Sub New(ByVal other As GH_Number)
            ' Copies only the Double, so the new instance is independent of other; other must not
            ' be Nothing, or reading its Value fails.
            MyBase.New(other.Value)
        End Sub

        Public Overrides Function Duplicate() As IGH_Goo
            ' Goes through the copy constructor, so Duplicate and DuplicateNumber both return a
            ' distinct instance holding an equal value.
            Return DuplicateNumber()
        End Function
        Public Function DuplicateNumber() As GH_Number
            Return New GH_Number(Me)
        End Function
#End Region

#Region ":: properties [overrides]"
        ''' <summary>
        ''' 检查数值是否有效.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                ' Validity is decided entirely by RhinoMath.IsValidDouble on the stored value.
                Return Rhino.RhinoMath.IsValidDouble(m_value)
            End Get
        End Property
        ''' <summary>
        ''' 检查数值是否有效
        ''' </summary>
        Public Overrides ReadOnly Property IsValidWhyNot As String
            Get
                Return GH_Format.FormatDoubleValidity(m_value, "数值")
            End Get
        End Property
        Public Overrides Function ToString() As String
            Dim str As String = GH_Format.FormatDouble(m_value)
            Return str
        End Function
        Public Overrides ReadOnly Property TypeDescription As String
            Get
                Return "一个双精度浮点数值"
            End Get
        End Property
        Public Overrides ReadOnly Property TypeName As String
            Get
                Return ("Number")
            End Get
        End Property
#End Region

#Region ":: casting [overrides]"

        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            Return GH_Convert.ToDouble(source, m_value, GH_Conversion.Both)
        End Function
        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

            ' Succeeds when T can hold a Double: T = Double or Object gets the value, while T =
            ' Integer fails and leaves target untouched, because Integer is not assignable from
            ' Double.
            If (GetType(T).IsAssignableFrom(GH_TypeLib.t_double)) Then
                ' Boxing first lets CType unbox to T at run time, since VB has no direct
                ' conversion from Double to an unconstrained T.
                Dim obj As Object = CType(m_value, Object)
                target = CType(obj, T)
                Return True
            End If
            Return False
        End Function

#End Region

#Region ":: quick cast implementation"

        ''' <summary>
        ''' 数值的快抛类型是 System.Double
        ''' </summary>
        ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
            Get
                Return GH_QuickCastType.num
            End Get
        End Property
        ''' <summary>
        ''' 以双精度浮点数值的哈希码表示哈希值.
        ''' 该方法会丢失舍入误差较小的浮点值.
        ''' </summary>
        ''' <returns></returns>
        Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
            ' Rounding to nine decimals makes values that differ only past that place hash alike;
            ' for example, 1.0000000001 and 1.0 both hash as 1.0.
            Dim d As Double = Math.Round(m_value, 9)
            Return d.GetHashCode()
        End Function
        Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
            ' For Boolean, integer and number kinds the distance is the absolute numeric
            ' difference, and Boolean and integer items both supply their value through QC_Int.
            Select Case (other.QC_Type)
                Case GH_QuickCastType.bool
                    Return Math.Abs(other.QC_Int - m_value)
                Case GH_QuickCastType.int
                    Return Math.Abs(other.QC_Int - m_value)
                Case GH_QuickCastType.num
                    Return Math.Abs(other.QC_Num - m_value)
                Case GH_QuickCastType.text
                    ' For text, the work goes to the other item, with this number formatted as a
                    ' GH_String, so the text side's own distance measure decides the result.
                    Return other.QC_Distance(New GH_String(GH_Format.FormatDouble(m_value)))
                Case Else
                    ' Any kind not listed has no distance to a number, so the call throws instead
                    ' of returning a value.
                    Throw New InvalidOperationException("GH_Number.QC_Distance不能被此类型参数调用，类型为 " & other.GetType.FullName)
            End Select
        End Function

        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
            ' Any nonzero value is True, including NaN because NaN = 0 is False; only 0.0 and -0.0
            ' give False.
            Return Not CBool(m_value = 0)
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
            Return New Complex(m_value)
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
            ' A number has no matrix form, so this member always throws InvalidCastException, as
            ' do QC_Pt, QC_Vec and QC_Interval.
            Throw New System.InvalidCastException("GH_Number不能转换为Rhino.Geometry.Matrix")
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
            ' Rounds halves away from zero before converting, so 2.5 gives 3 and -2.5 gives -3;
            ' Convert.ToInt32 throws OverflowException for NaN or for values outside the Int32
            ' range.
            Return Convert.ToInt32(Math.Round(m_value, MidpointRounding.AwayFromZero))
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
            Return m_value
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
            Return GH_Format.FormatDouble(m_value)
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
            Throw New System.InvalidCastException("GH_Number不能转换为Rhino.Geometry.Point3d")
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
            Throw New System.InvalidCastException("GH_Number不能转换为Rhino.Geometry.Vector3d")
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
            ' Clamps to 0..1 and scales to 0..255 to get one grey level, which is used for red,
            ' green and blue at full opacity. For example, 0.5 gives 127.5, which Convert.ToInt32
            ' rounds to even as 128, while -3 gives black and 2 gives white.
            Dim alpha As Integer = Convert.ToInt32(Math.Min(Math.Max(m_value, 0.0), 1.0) * 255.0)
            Return System.Drawing.Color.FromArgb(alpha, alpha, alpha)
        End Function
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
            Throw New System.InvalidCastException("GH_Number不能转换为Rhino.Geometry.Interval")
        End Function
        Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
            ' Items of different kinds are ordered by their QC_Type enum values, so numbers sort
            ' as a group against other kinds before any value is looked at.
            If (Not (QC_Type = other.QC_Type)) Then
                Return QC_Type.CompareTo(other.QC_Type)
            End If
            ' Only reached when other reports the number kind, so its value is read through
            ' QC_Num.
            Dim d As Double = other.QC_Num
            ' Values closer than 1e-9 count as equal: 1.0 and 1.0000000005 compare as 0, while 1.0
            ' and 1.00000001 fall through to an ordinary Double comparison and give -1.
            If (Math.Abs((d - m_value)) < 0.000000001) Then
                Return 0
            End If
            Return m_value.CompareTo(d)
        End Function

#End Region

#Region "serialization [overrides]"
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            ' The value is stored under the key "number", which Read uses to restore it.
            writer.SetDouble("number", m_value)
            Return True
        End Function
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            ' Reads back the key written by Write and replaces the current value with it.
            m_value = reader.GetDouble("number")
            Return True
        End Function
#End Region

#Region ":: ghpython "
        Public Overrides Function EmitProxy() As IGH_GooProxy
            ' Passes this instance to the proxy, whose FromString writes parsed values back
            ' through Owner.Value.
            Return New GH_Proxy(Me)
        End Function
        ''' <summary>
        ''' Text-editing and property-grid view of a GH_Number: it parses user text into the owner,
        ''' formats the owner for display, and adds read-only views in scientific notation, sign and
        ''' rounded round-trip form.
        ''' </summary>
        Private Class GH_Proxy
            Inherits GH_GooProxy(Of GH_Number)

            Public Sub New(ByVal Value As GH_Number)
                MyBase.New(Value)
            End Sub

            Public Overrides ReadOnly Property IsParsable As Boolean
                Get
                    Return True
                End Get
            End Property

            Public Overrides Function FromString(ByVal [in] As String) As Boolean
                Dim num As Double
                ' On success the parsed value replaces the owner's value; on failure the owner
                ' becomes NaN, so bad input leaves an invalid number rather than the previous one.
                If (GH_Convert.ToDouble([in], num, GH_Conversion.Both)) Then
                    Me.Owner.Value = num
                    Return True
                Else
                    Me.Owner.Value = Double.NaN
                    Return False
                End If
            End Function

            Public Overrides Function ToString() As String
                ' Infinities and NaN are handled first through String.Format, so they print with
                ' the current culture's symbols instead of going through GH_Format.FormatDouble.
                If (Double.IsPositiveInfinity(Me.Owner.Value)) Then
                    Return String.Format("{0}", Double.PositiveInfinity)
                End If
                If (Double.IsNegativeInfinity(Me.Owner.Value)) Then
                    Return String.Format("{0}", Double.NegativeInfinity)
                End If
                If (Double.IsNaN(Me.Owner.Value)) Then
                    Return String.Format("{0}", Double.NaN)
                End If
                ' Only exact matches get names: Math.PI gives "Pi", Math.E gives "e" and
                ' Double.Epsilon gives "Epsilon", while 3.14159 falls through to the owner's
                ' ToString.
                Return (If(Me.Owner.Value = Double.Epsilon, "Epsilon", (If(Me.Owner.Value = Math.PI, "Pi", (If(Me.Owner.Value = Math.E, "e", Me.Owner.ToString()))))))
            End Function


            <CategoryAttribute("Format")>
            <DescriptionAttribute("The scientific numeric format of the value")>
            <DisplayNameAttribute("Scientific notation")>
            Public ReadOnly Property FormatScientific As String
                Get
                    ' Infinities get their own labels ahead of the general validity test; valid
                    ' values use the "E" format, so 1234.5 displays as 1.234500E+003.
                    If (Double.IsPositiveInfinity(Me.Owner.Value)) Then
                        Return "正无穷"
                    End If
                    If (Double.IsNegativeInfinity(Me.Owner.Value)) Then
                        Return "负无穷"
                    End If
                    Return (If(Not Rhino.RhinoMath.IsValidDouble(Me.Owner.Value), "无效的", (String.Format("{0:E}", Me.Owner.Value))))
                End Get
            End Property

            <CategoryAttribute("Format")>
            <DescriptionAttribute("The sign of the number")>
            Public ReadOnly Property Sign As String
                Get
                    ' Invalid values are reported before the sign tests; zero, including -0.0,
                    ' gets the unsigned label because -0.0 = 0 is True.
                    If (Not Rhino.RhinoMath.IsValidDouble(Me.Owner.Value)) Then
                        Return "无效的"
                    End If
                    If (Me.Owner.Value = 0) Then
                        Return "无符号"
                    ElseIf (Me.Owner.Value > 0) Then
                        Return "positive"
                    ElseIf (Me.Owner.Value < 0) Then
                        Return "negative"
                    Else
                        Return "未指定"
                    End If
                End Get
            End Property


            <CategoryAttribute("Format")>
            <DescriptionAttribute("Number")>
            <DisplayNameAttribute("Number")>
            Public ReadOnly Property Number As String
                Get
                    If (Not Rhino.RhinoMath.IsValidDouble(Me.Owner.Value)) Then
                        Return "无效的"
                    End If

                    Dim num As Double = Me.Owner.Value
                    ' Rounding to 12 decimals before the round-trip "R" format hides binary noise:
                    ' 0.1 + 0.2, stored as 0.30000000000000004, displays as 0.3.
                    num = Math.Round(num, 12)
                    Return String.Format("{0:R}", num)
                End Get
            End Property

        End Class
#End Region
    End Class

End Namespace
