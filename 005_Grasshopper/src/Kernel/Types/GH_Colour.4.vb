' Wraps a System.Drawing.Color as Grasshopper data. Only Color.Empty counts as invalid. Casting
' both ways goes through GH_Convert and GH_TypeLib. The quick-cast interface lets expressions
' treat a colour as a number, text, point, vector or colour, compare colours channel by channel,
' and measure the distance between them in normalised ARGB space. Serialisation stores the value
' under the key "color". A nested proxy exposes the integer ARGB value, the colour itself and
' clamped per-channel properties for editing, plus parsing from text.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports GH_IO.Serialization
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Types.Transforms

Namespace Grasshopper.Kernel.Types

  Public Class GH_Colour
    Inherits GH_Goo(Of Color)
    Implements IGH_QuickCast

    Public Sub New()
    End Sub
    Public Sub New(ByVal colour As Color)
      MyBase.New(colour)
    End Sub
    Public Sub New(ByVal other As GH_Colour)
      ' Color is a structure, so the copy is independent of other's later changes.
      MyBase.New(other.Value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateColour()
    End Function
    Public Function DuplicateColour() As GH_Colour
      Return New GH_Colour(Me)
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Only Color.Empty is invalid. Transparent black created by Color.FromArgb(0) still counts
        ' as valid.
        Return Not m_value.IsEmpty
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        ' A valid colour reports an empty reason string.
        If IsValid Then Return String.Empty
        Return "色彩为空。"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatColour(m_value)
    End Function
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "一个32位ARGB色彩"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "色彩"
      End Get
    End Property

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' The conversion writes straight into m_value through the ByRef argument. GH_Conversion.Both
      ' allows both primary and secondary conversions.
      Return GH_Convert.ToColor(source, m_value, GH_Conversion.Both)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds when T is assignable from the type in GH_TypeLib.t_color. Boxing through an
      ' Object lets DirectCast reach the generic T.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_color) Then
        Dim ptr As Object = m_value
        target = DirectCast(ptr, T)
        Return True
      Else
        Return False
      End If
    End Function

#Region "Quick cast interface"

    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.col
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return m_value.GetHashCode
    End Function
    ''' <summary>
    ''' Channel differences are scaled into 0..1 and combined as a four-dimensional Euclidean
    ''' distance.
    ''' </summary>
    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Select Case other.QC_Type

        Case GH_QuickCastType.col

          Dim col As Color = other.QC_Col
          Dim f As Double = 1.0 / 255.0
          ' Widening to Short keeps the subtraction signed, so smaller minus larger gives a
          ' negative value for Abs. Example: opaque black versus opaque white gives dR = dG = dB =
          ' 1 and dA = 0, so the distance is the square root of 3, about 1.732. The largest
          ' possible result is 2.
          Dim dR As Double = f * Math.Abs(CShort(m_value.R) - CShort(col.R))
          Dim dG As Double = f * Math.Abs(CShort(m_value.G) - CShort(col.G))
          Dim dB As Double = f * Math.Abs(CShort(m_value.B) - CShort(col.B))
          Dim dA As Double = f * Math.Abs(CShort(m_value.A) - CShort(col.A))
          Return Math.Sqrt(dR * dR + dG * dG + dB * dB + dA * dA)

        Case Else

          ' Distances are defined only between colours. Any other quick-cast type throws.
          Throw New InvalidOperationException("GH_Colour.QC_Distance不能被此类型参数调用，类型为 " & other.GetType.FullName)

      End Select
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' False only for exactly opaque black. Transparent black has a different ARGB value and
      ' gives True.
      Return m_value.ToArgb <> Color.Black.ToArgb
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> Function QC_Complex() As Grasshopper.Kernel.Types.Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("GH_Colour不能转换为Grasshopper.Kernel.Types.Complex")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Colour不能转换为Rhino.Geometry.Matrix")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' ToArgb packs alpha into the top byte, so any colour with alpha above 127, including every
      ' opaque one, gives a negative integer.
      Return m_value.ToArgb
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("GH_Colour不能转换为Grasshopper.Kernel.Types.Complex")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatColour(m_value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Dim pt As Point3d
      ' Uses only secondary conversion. pt starts as a zeroed Point3d.
      GH_Convert.ToPoint3d(m_value, pt, GH_Conversion.Secondary)
      Return pt
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Dim v As Vector3d
      GH_Convert.ToVector3d(m_value, v, GH_Conversion.Secondary)
      Return v
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Return m_value
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> <Browsable(False)> Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Colour不能转换我Rhino.Geometry.Interval")
    End Function
    Public Function QC_CompareTo(ByVal other As Expressions.IGH_QuickCast) As Integer Implements Expressions.IGH_QuickCast.QC_CompareTo
      ' Values of different quick-cast types are ordered by their type first.
      If Me.QC_Type <> other.QC_Type Then Return Me.QC_Type.CompareTo(other.QC_Type)

      Dim C As Integer

      ' Same-type values are ordered by R, then G, then B, then A. For example, R = 10 sorts after
      ' R = 5 whatever the other channels hold.
      C = m_value.R.CompareTo(other.QC_Col.R) : If C <> 0 Then Return C
      C = m_value.G.CompareTo(other.QC_Col.G) : If C <> 0 Then Return C
      C = m_value.B.CompareTo(other.QC_Col.B) : If C <> 0 Then Return C
      C = m_value.A.CompareTo(other.QC_Col.A) : If C <> 0 Then Return C
      Return 0
    End Function
#End Region

#Region "Serialisation"

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Read uses the same "color" key.
      writer.SetDrawingColor("color", m_value)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      m_value = reader.GetDrawingColor("color")
      Return True
    End Function

#End Region
#Region " Proxy Class "

    Public Overloads Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Colour)

      Public Sub New(ByVal Value As GH_Colour)
        MyBase.New(Value)
      End Sub

      ''' <summary>
      ''' Reporting True lets the proxy accept typed text through FromString.
      ''' </summary>
      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim val As Color
        ' Text is converted with secondary conversion. On failure the owner's value is left
        ' unchanged and False is returned.
        If Not GH_Convert.ToColor([in], val, GH_Conversion.Secondary) Then Return False
        Owner.Value = val
        Return True
      End Function

      ''' <summary>
      ''' RefreshProperties.All refreshes every property in the grid, because editing any one of
      ''' these changes the values the others show.
      ''' </summary>
      <Category("Colour"), DisplayName("Integer"), RefreshProperties(RefreshProperties.All), Description("The integer representation of this colour")> _
      Property ARGB_Integer() As Int32
        Get
          Return Owner.Value.ToArgb
        End Get
        Set(ByVal value As Int32)
          ' Color.FromArgb(Int32) unpacks all four channels from the integer. UserString is
          ' cleared after every edit, as in each setter below.
          Owner.Value = Color.FromArgb(value)
          UserString = Nothing
        End Set
      End Property

      <Category("Colour"), RefreshProperties(RefreshProperties.All), Description("The colour itself")> _
      Property Colour() As Color
        Get
          Return Owner.Value
        End Get
        Set(ByVal value As Color)
          Owner.Value = value
          UserString = Nothing
        End Set
      End Property

      <Category("Channels"), RefreshProperties(RefreshProperties.All), Description("The amount of red")> _
      Property Red() As Int32
        Get
          Return Owner.Value.R
        End Get
        Set(ByVal value As Int32)
          ' The value is clamped to 0..255 because Color.FromArgb throws for components outside
          ' that range. For example, 300 becomes 255 and -5 becomes 0.
          value = Math.Max(value, 0)
          value = Math.Min(value, 255)
          ' The colour is rebuilt with the other three channels unchanged, since Color values
          ' cannot be modified in place.
          Owner.Value = Color.FromArgb(Owner.Value.A, value, Owner.Value.G, Owner.Value.B)
          UserString = Nothing
        End Set
      End Property

      <Category("Channels"), RefreshProperties(RefreshProperties.All), Description("The amount of green")> _
      Property Green() As Int32
        Get
          Return Owner.Value.G
        End Get
        Set(ByVal value As Int32)
          value = Math.Max(value, 0)
          value = Math.Min(value, 255)
          Owner.Value = Color.FromArgb(Owner.Value.A, Owner.Value.R, value, Owner.Value.B)
          UserString = Nothing
        End Set
      End Property

      <Category("Channels"), RefreshProperties(RefreshProperties.All), Description("The amount of blue")> _
      Property Blue() As Int32
        Get
          Return Owner.Value.B
        End Get
        Set(ByVal value As Int32)
          value = Math.Max(value, 0)
          value = Math.Min(value, 255)
          Owner.Value = Color.FromArgb(Owner.Value.A, Owner.Value.R, Owner.Value.G, value)
          UserString = Nothing
        End Set
      End Property

      <Category("Channels"), RefreshProperties(RefreshProperties.All), Description("The amount of transparency")> _
      Property Alpha() As Int32
        Get
          Return Owner.Value.A
        End Get
        Set(ByVal value As Int32)
          value = Math.Max(value, 0)
          value = Math.Min(value, 255)
          Owner.Value = Color.FromArgb(value, Owner.Value.R, Owner.Value.G, Owner.Value.B)
          UserString = Nothing
        End Set
      End Property

    End Class

#End Region


  End Class

End Namespace
