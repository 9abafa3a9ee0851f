' Wraps a System.Drawing.Color as Grasshopper data, with casting, validity, text formatting,
' serialisation and an editable proxy. Casting in goes through GH_Convert.ToColor. Casting out
' only succeeds for targets that can hold the stored colour. The IGH_QuickCast members let generic
' code compare, measure distance between, and convert colour values without knowing the concrete
' type. The distance is a normalised ARGB distance, and the sort order compares R, G, B and then
' A. The nested GH_Proxy exposes the colour, its packed integer and its clamped channels as
' property-grid entries, each writing straight into the owning instance.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports GH_IO.Serialization

Imports System.Drawing
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
Public Class GH_Colour
    Inherits GH_Goo(Of Drawing.Color)
    Implements IGH_QuickCast

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(colour As Color)
        MyBase.New(colour)
    End Sub

    Public Sub New(other As GH_Colour)
        MyBase.New(other.Value)
    End Sub

    ''' <summary>
    ''' Color is a structure, so the duplicate's value is an independent copy of this one.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
        Return DuplicateColour()
    End Function

    Public Function DuplicateColour() As GH_Colour
        Return New GH_Colour(Me)
    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' Only Color.Empty is invalid. A colour built with all four channels at zero, such as
    ''' Color.FromArgb(0, 0, 0, 0), is not IsEmpty and counts as valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return Not m_value.IsEmpty
        End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot() As String
        Get
            If IsValid Then Return String.Empty
            Return "Colour is empty."
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return GH_Format.FormatColour(m_value)
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
        Get
            Return "A 32bit, ARGB colour"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
        Get
            Return "Colour"
        End Get
    End Property

#End Region

#Region "Casting"
    ''' <summary>
    ''' GH_Convert.ToColor writes straight into m_value, and GH_Conversion.Both allows both primary
    ''' and secondary conversions.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
        Return GH_Convert.ToColor(source, m_value, GH_Conversion.Both)
    End Function

    ''' <summary>
    ''' Succeeds only when T can be assigned from the type held in GH_TypeLib.t_color. The value is
    ''' boxed through Object so the generic CType can unbox it to T. On failure, target is left
    ''' untouched.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
        If GetType(T).IsAssignableFrom(GH_TypeLib.t_color) Then
            Dim ptr As Object = m_value
            target = CType(ptr, T)
            Return True
        End If

        Return False
    End Function
#End Region

#Region "QuickCast From IGH_QuickCast Interface"
    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
        Get
            Return GH_QuickCastType.col
        End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
        Return m_value.GetHashCode()
    End Function

    ''' <summary>
    ''' Each channel difference is scaled to 0..1 and combined as a Euclidean distance over four
    ''' channels, giving 0 to 2. Opaque black against opaque white gives dr = dg = db = 1 and da =
    ''' 0, so the result is sqrt(3), about 1.732. Converting to Integer first keeps a negative
    ''' difference such as 10 - 200 out of Byte arithmetic.
    ''' </summary>
    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
        Select Case other.QC_Type
            Case GH_QuickCastType.col
                Dim oc = other.QC_Col
                Dim wt As Double = 1.0 / 255.0
                Dim dr As Double = wt * Math.Abs(CInt(m_value.R) - CInt(oc.R))
                Dim dg As Double = wt * Math.Abs(CInt(m_value.G) - CInt(oc.G))
                Dim db As Double = wt * Math.Abs(CInt(m_value.B) - CInt(oc.B))
                Dim da As Double = wt * Math.Abs(CInt(m_value.A) - CInt(oc.A))
                Return Math.Sqrt(dr * dr + dg * dg + db * db + da * da)

            Case Else
                Throw New InvalidOperationException("GH_Colour.QC_Distance cannot be called with a parameter of type " & other.GetType().FullName)
        End Select
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
        ' Returns False only for a value equal to Color.Black; every other colour is True.
        Return Not (m_value = Color.Black)
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QC_Complex() As Types.Complex Implements IGH_QuickCast.QC_Complex
        Throw New InvalidCastException("GH_Colour cannot be cast to Grasshopper.Kernel.Types.Complex")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
        Throw New InvalidCastException("GH_Colour cannot be cast to Rhino.Geometry.Matrix")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
        ' ToArgb packs alpha into the high byte, so any colour with alpha of 128 or more is
        ' negative. Opaque white gives -1.
        Return m_value.ToArgb()
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
        Throw New InvalidCastException("GH_Colour cannot be cast to Grasshopper.Kernel.Types.Complex")
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
        Return GH_Format.FormatColour(m_value)
    End Function

    ''' <summary>
    ''' The conversion's success flag is ignored, so a failed conversion returns the default Point3d
    ''' at the origin. QC_Vec behaves the same way with a zero vector.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
        Dim result As Rhino.Geometry.Point3d
        GH_Convert.ToPoint3d(m_value, result, GH_Conversion.Secondary)
        Return result
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
        Dim result As Rhino.Geometry.Vector3d
        GH_Convert.ToVector3d(m_value, result, GH_Conversion.Secondary)
        Return result
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
        Return m_value
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
        Throw New InvalidCastException("GH_Colour cannot be cast to Rhino.Geometry.Interval")
    End Function

    ''' <summary>
    ''' Values of different quick-cast types are ordered by their QC_Type. Colours are compared
    ''' channel by channel in R, G, B, A order, and the first difference decides. For example, R 255
    ''' with G 0 sorts after R 254 with G 255.
    ''' </summary>
    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
        If QC_Type <> other.QC_Type Then
            Return QC_Type.CompareTo(other.QC_Type)
        End If

        Dim rc As Integer

        rc = m_value.R.CompareTo(other.QC_Col.R)
        If rc <> 0 Then Return rc

        rc = m_value.G.CompareTo(other.QC_Col.G)
        If rc <> 0 Then Return rc

        rc = m_value.B.CompareTo(other.QC_Col.B)
        If rc <> 0 Then Return rc

        rc = m_value.A.CompareTo(other.QC_Col.A)
        If rc <> 0 Then Return rc

        Return 0
    End Function
#End Region

#Region "Serialisation"
    ''' <summary>
    ''' Stores the whole colour under the single key "color", which Read expects to find.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
        writer.SetDrawingColor("color", m_value)
        Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
        m_value = reader.GetDrawingColor("color")
        Return True
    End Function
#End Region
    Public Overrides Function EmitProxy() As IGH_GooProxy
        Return New GH_Proxy(Me)
    End Function
    ''' <summary>
    ''' Property-grid wrapper. Every setter writes a new Color into Owner.Value and then clears
    ''' UserString. RefreshProperties.All makes the grid re-read every entry, so editing Red also
    ''' updates Integer and Colour.
    ''' </summary>
    Private Class GH_Proxy
        Inherits GH_GooProxy(Of GH_Colour)

        Public Sub New(ByVal Value As GH_Colour)
            MyBase.New(Value)
        End Sub

        Public Overrides ReadOnly Property IsParsable As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Parsing uses secondary conversions only. If text cannot be converted, it returns False
        ''' and the owner keeps its value.
        ''' </summary>
        Public Overrides Function FromString(ByVal [in] As String) As Boolean
            Dim result As Drawing.Color
            If GH_Convert.ToColor([in], result, GH_Conversion.Secondary) Then
                Owner.Value = result
                Return True
            End If
            Return False
        End Function

        <Category("Colour")>
        <DisplayName("Integer")>
        <Description("The integer representation of this colour")>
        <RefreshProperties(RefreshProperties.All)>
        Public Property ARGB_Integer() As Integer
            Get
                Return Owner.Value.ToArgb()
            End Get
            Set(ByVal value As Integer)
                ' Color.FromArgb(Integer) takes all 32 bits, alpha included, so every Integer maps
                ' to some colour and no clamping is needed.
                Owner.Value = Color.FromArgb(value)
                UserString = Nothing
            End Set
        End Property

        <Category("Colour")>
        <Description("The colour itself")>
        <RefreshProperties(RefreshProperties.All)>
        Public Property Colour() As Color
            Get
                Return Owner.Value
            End Get
            Set(ByVal value As Color)
                Owner.Value = value
                UserString = Nothing
            End Set
        End Property

        <Category("Channels")>
        <Description("The amount of red")>
        <RefreshProperties(RefreshProperties.All)>
        Public Property Red() As Integer
            Get
                Return Owner.Value.R
            End Get
            Set(ByVal value As Integer)
                ' Input is clamped to 0..255 before rebuilding the colour with the other three
                ' channels unchanged. For example, 300 becomes 255 and -5 becomes 0. Green, Blue
                ' and Alpha follow the same pattern.
                Dim c As Integer = value
                c = Math.Max(c, 0)
                c = Math.Min(c, 255)

                Owner.Value = Color.FromArgb(CType(Owner.Value.A, Integer), c, CType(Owner.Value.G, Integer), CType(Owner.Value.B, Integer))
                UserString = Nothing
            End Set
        End Property

        <Category("Channels")>
        <Description("The amount of green")>
        <RefreshProperties(RefreshProperties.All)>
        Public Property Green() As Integer
            Get
                Return Owner.Value.G
            End Get
            Set(ByVal value As Integer)
                Dim c As Integer = value
                c = Math.Max(c, 0)
                c = Math.Min(c, 255)

                Owner.Value = Color.FromArgb(CType(Owner.Value.A, Integer), CType(Owner.Value.R, Integer), c, CType(Owner.Value.B, Integer))
                UserString = Nothing
            End Set
        End Property

        <Category("Channels")>
        <Description("The amount of blue")>
        <RefreshProperties(RefreshProperties.All)>
        Public Property Blue() As Integer
            Get
                Return Owner.Value.B
            End Get
            Set(ByVal value As Integer)
                Dim c As Integer = value
                c = Math.Max(c, 0)
                c = Math.Min(c, 255)

                Owner.Value = Color.FromArgb(CType(Owner.Value.A, Integer), CType(Owner.Value.R, Integer), CType(Owner.Value.G, Integer), c)
                UserString = Nothing
            End Set
        End Property

        <Category("Channels")>
        <Description("The amount of transparency")>
        <RefreshProperties(RefreshProperties.All)>
        Public Property Alpha() As Integer
            Get
                Return Owner.Value.A
            End Get
            Set(ByVal value As Integer)
                Dim c As Integer = value
                c = Math.Max(c, 0)
                c = Math.Min(c, 255)

                Owner.Value = Color.FromArgb(c, CType(Owner.Value.R, Integer), CType(Owner.Value.G, Integer), CType(Owner.Value.B, Integer))
                UserString = Nothing
            End Set
        End Property
    End Class
End Class
End Namespace
