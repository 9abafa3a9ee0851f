Imports System
Imports System.Drawing
Imports System.ComponentModel

Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types
    ''' <summary>
    ''' Light class that holds a double precision value that comes from the RhinoCommon SDK.
    ''' </summary>
    Public Class GH_Number
        Inherits GH_Goo(Of Double)
        Implements IGH_QuickCast

#Region "Constructors"
        ''' <summary>
        ''' Initializes a new instance of the <see cref="GH_Number"/> class.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="GH_Number"/> class based on another number.
        ''' </summary>
        ''' <param name="number">Number to duplicate</param>
        Public Sub New(ByVal number As Double)
            MyBase.New(number)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="GH_Number"/> class based on another instance.
        ''' </summary>
        ''' <param name="other">Instance to duplicate</param>
        Public Sub New(ByVal other As GH_Number)
            MyBase.New(other.Value)
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Duplicate this instance.
        ''' </summary>
        ''' <returns>A new instance of this number.</returns>
        Public Overrides Function Duplicate() As IGH_Goo
            Return DuplicateNumber()
        End Function

        Public Function DuplicateNumber() As GH_Number
            Return New GH_Number(Me)
        End Function

        ''' <summary>
        ''' Number is valid if it is a valid double (not NaN or infinite).
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                Return RhinoMath.IsValidDouble(m_value)
            End Get
        End Property

        ''' <summary>
        ''' Formats the double precision value to a string. Uses RhinoCommon formatting.
        ''' </summary>
        ''' <returns>A formatted string of this value.</returns>
        Public Overrides Function ToString() As String
            Return GH_Format.FormatDouble(m_value)
        End Function

        ''' <summary>
        ''' Gets a descriptive type name for this value.
        ''' </summary>
        Public Overrides ReadOnly Property TypeDescription() As String
            Get
                Return "A double-precision, floating point number"
            End Get
        End Property

        ''' <summary>
        ''' Gets a type name for this value.
        ''' </summary>
        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Number"
            End Get
        End Property


        ''' <summary>
        ''' Attempts to cast any object to a number.
        ''' </summary>
        ''' <param name="source">An object to be casted to a <see cref="GH_Number"/>.</param>
        ''' <returns>True on success, False on failure.</returns>
        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            ' The converted value is written straight into m_value.
            Return GH_Convert.ToDouble(source, m_value, GH_Conversion.Both)
        End Function

        ''' <summary>
        ''' Attempts to cast this <see cref="GH_Number"/> to a double.
        ''' </summary>
        ''' <param name="target">The target object.</param>
        ''' <returns>True if casting was successful.</returns>
        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            ' T may be Double or any type a Double can be assigned to, such as Object or
            ' IComparable.
            If GetType(T).IsAssignableFrom(GH_TypeLib.t_double) Then
                ' A generic T cannot be converted from Double directly, so the value is boxed
                ' first.
                target = CType(CType(m_value, Object), T)
                Return True
            End If

            Return False
        End Function
#End Region

#Region "Implicit IGH_QuickCast Implementation"
        ''' <summary>
        ''' Statically declares that this <see cref="GH_Number"/> is a number type.
        ''' </summary>
        Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
            Get
                Return GH_QuickCastType.num
            End Get
        End Property

        ''' <summary>
        ''' Gets the value of this <see cref="GH_Number"/> as a boolean.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
            ' Any non-zero value is True, and so is NaN, because NaN <> 0 is True.
            Return m_value <> 0
        End Function

        ''' <summary>
        ''' Gets the value of this <see cref="GH_Number"/> as a complex.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
            Dim c As New Complex(m_value)
            Return c
        End Function

        ''' <summary>
        ''' Gets the value of this <see cref="GH_Number"/> as an integer.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
            ' Convert.ToInt32 rounds to the nearest integer with ties to even, so 2.5 gives 2 and
            ' 3.5 gives 4. It throws OverflowException for NaN, infinity and values outside the
            ' Int32 range.
            Return System.Convert.ToInt32(m_value)
        End Function

        ''' <summary>
        ''' Gets the value of this <see cref="GH_Number"/> as a double.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
            Return m_value
        End Function

        ''' <summary>
        ''' Gets the value of this <see cref="GH_Number"/> as a string.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
            Return GH_Format.FormatDouble(m_value)
        End Function

        ''' <summary>
        ''' Gets the value of this <see cref="GH_Number"/> as a point.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
            ' A single number has no point form, so callers should check QC_Type before asking for
            ' one.
            Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Point3d")
        End Function

        ''' <summary>
        ''' Gets the value of this <see cref="GH_Number"/> as a vector.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
            Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Vector3d")
        End Function

        ''' <summary>
        ''' Gets the value of this <see cref="GH_Number"/> as a colour.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
            ' The value is clamped to 0..1 and scaled to a grey level. 0.5 gives 127.5, which
            ' rounds to 128; negative values give black and values above 1 give white. NaN passes
            ' through Min and Max unchanged, so Convert.ToInt32 throws for it.
            Dim ival As Integer = System.Convert.ToInt32(Math.Min(Math.Max(m_value, 0.0), 1.0) * 255.0)
            Return Color.FromArgb(ival, ival, ival)
        End Function

        ''' <summary>
        ''' Gets the value of this <see cref="GH_Number"/> as an interval.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
            Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Interval")
        End Function

        ''' <summary>
        ''' Compares this number with the quick cast contents of another data type.
        ''' </summary>
        ''' <param name="other">Target object.</param>
        ''' <returns><list type="bullet">
        ''' <item>+1 if this instance is bigger than other.</item>
        ''' <item>-1 if this instance is smaller than other.</item>
        ''' <item> 0 if the instances are equal.</item>
        ''' </list>
        ''' </returns>
        Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
            ' The other value is compared through its number form, so any exception from
            ' other.QC_Num passes through. Double.CompareTo orders NaN below every other value and
            ' equal to NaN.
            Return m_value.CompareTo(other.QC_Num)
        End Function
#End Region

#Region "Serialisation"
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            ' Read uses the same "number" key, so the two must always change together.
            writer.SetDouble("number", m_value)
            Return True
        End Function

        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            m_value = reader.GetDouble("number")
            Return True
        End Function
#End Region

#Region "Proxy Functionality"
        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_Proxy(Me)
        End Function

        ''' <summary>
        ''' This makes a number editable in the property grid; IsParsable lets the user type a new
        ''' value that FromString applies.
        ''' </summary>
        Private Class GH_Proxy
            Inherits GH_GooProxy(Of GH_Number)

            Public Sub New(ByVal Value As GH_Number)
                MyBase.New(Value)
            End Sub

            Public Overrides ReadOnly Property IsParsable() As Boolean
                Get
                    Return True
                End Get
            End Property

            Public Overrides Function FromString(ByVal [in] As String) As Boolean
                Dim r As Double
                ' A failed parse sets the owner to NaN rather than keeping the old value, so the
                ' number becomes invalid.
                If (GH_Convert.ToDouble([in], r, GH_Conversion.Both)) Then
                    m_owner.Value = r
                    Return True
                Else
                    m_owner.Value = Double.NaN
                    Return False
                End If
            End Function

            Public Overrides Function ToString() As String
                ' Special values are matched by exact equality only, so an approximation such as
                ' 3.14159 is shown as a plain number.
                If (Double.IsPositiveInfinity(m_owner.Value)) Then
                    Return String.Format("{0}", Double.PositiveInfinity)
                ElseIf (Double.IsNegativeInfinity(m_owner.Value)) Then
                    Return String.Format("{0}", Double.NegativeInfinity)
                ElseIf (Double.IsNaN(m_owner.Value)) Then
                    Return String.Format("{0}", Double.NaN)
                ElseIf (m_owner.Value = Double.Epsilon) Then
                    Return "Epsilon"
                ElseIf (m_owner.Value = Math.PI) Then
                    Return "Pi"
                ElseIf (m_owner.Value = Math.E) Then
                    Return "e"
                Else
                    Return m_owner.ToString
                End If
            End Function

            <Category("Format")> _
            <Description("The sign of the number")> _
            Public ReadOnly Property Sign() As String
                Get
                    ' Invalid values are tested first because every comparison with NaN is False.
                    If (Not RhinoMath.IsValidDouble(m_owner.Value)) Then
                        Return "Invalid"
                    ElseIf (m_owner.Value = 0) Then
                        Return "no sign"
                    ElseIf (m_owner.Value > 0) Then
                        Return "positive"
                    ElseIf (m_owner.Value < 0) Then
                        Return "negative"
                    Else
                        Return "unspecified"
                    End If
                End Get
            End Property

            <Category("Format")> _
            <Description("The scientific numeric format of the value")> _
            <DisplayName("Scientific notation")> _
            Public ReadOnly Property FormatScientific() As String
                Get
                    ' Infinities are tested before the general validity check so they get their
                    ' own text instead of "Invalid".
                    If (Double.IsPositiveInfinity(m_owner.Value)) Then
                        Return "Positive Infinity"
                    ElseIf (Double.IsNegativeInfinity(m_owner.Value)) Then
                        Return "Negative Infinity"
                    ElseIf (Not RhinoMath.IsValidDouble(m_owner.Value)) Then
                        Return "Invalid"
                    Else
                        ' The "E" format gives six decimals by default; for example, 1234.5
                        ' becomes 1.234500E+003.
                        Return String.Format("{0:E}", m_owner.Value)
                    End If
                End Get
            End Property

            <Category("Format")> _
            <Description("Number")> _
            <DisplayName("Number")> _
            Public ReadOnly Property Number() As String
                Get
                    If (Not RhinoMath.IsValidDouble(m_owner.Value)) Then
                        Return "Invalid"
                    Else
                        Dim val As Double = m_owner.Value
                        ' Rounding to 12 decimals hides binary noise: 0.1 + 0.2 is
                        ' 0.30000000000000004, which rounds to 0.3.
                        val = Math.Round(val, 12)
                        ' "R" prints the shortest text that parses back to the same double.
                        Return String.Format("{0:R}", val)
                    End If
                End Get
            End Property
        End Class
#End Region

    End Class
End Namespace
