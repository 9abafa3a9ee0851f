' Wraps a System.Drawing.Color as a Grasshopper data item so it can be validated, cast, compared,
' serialized and edited. Casting in goes through GH_Convert.ToColor, while casting out yields only
' the colour itself. The IGH_QuickCast members expose the colour as text, an ARGB integer, a
' Boolean, a point or a vector, and throw InvalidCastException for the other kinds. Write and Read
' store the value under the single key "color". EmitProxy hands out a nested proxy whose
' properties edit the owner's Value directly, so property-grid edits to the integer, the colour or
' a single channel all land in the same value.
Option Explicit On
Imports System.Linq
Imports System.Drawing
Imports System.ComponentModel

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports GH_IO.Serialization
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  Public Class GH_Colour
    Inherits GH_Goo(Of Color)
    Implements IGH_QuickCast
    Implements IGH_ItemDescription

#Region " Constructors And Duplication "
    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal colour As Color)
      MyBase.New(colour)
    End Sub
    ''' <summary>
    ''' Copies the Color structure out of other; other must not be Nothing, since other.Value is
    ''' read unconditionally.
    ''' </summary>
    Public Sub New(ByVal other As GH_Colour)
      MyBase.New(other.Value)
    End Sub
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateColour()
    End Function
    Public Function DuplicateColour() As GH_Colour
      Return New GH_Colour(Me)
    End Function
#End Region

#Region " Assessment "
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Color.IsEmpty is true only for the uninitialised default structure, so a colour built
        ' with Color.FromArgb(0), which is fully transparent black, still counts as valid.
        If m_value.IsEmpty Then Return False
        Return True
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
#End Region

#Region " Preview + Identity "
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

#Region " Casting "
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' m_value is passed ByRef so GH_Convert writes the converted colour straight into the field;
      ' the return value is the conversion result, with both conversion levels allowed.
      Return GH_Convert.ToColor(source, m_value, GH_Conversion.Both)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' IsAssignableFrom lets T be GH_TypeLib.t_color itself or any of its base types such as
      ' Object. The value is boxed to Object first because an unconstrained generic T cannot be
      ' converted directly from a Color.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_color) Then
        target = CType(CType(m_value, Object), T)
        Return True
      End If

      Return False
    End Function
#End Region

#Region " QuickCast casting "
    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.col
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return m_value.GetHashCode()
    End Function
    ''' <summary>
    ''' Each channel difference is scaled by 1/255 into the range 0 to 1, and the four are combined
    ''' as a Euclidean length, so the result runs from 0 for identical colours to 2 for opaque black
    ''' against transparent white. For example, opaque red (255,0,0,255) against opaque blue
    ''' (0,0,255,255) gives rr = 1 and rb = 1, so the result is sqrt(2) ≈ 1.414. Only colour items
    ''' are accepted; any other QC_Type throws.
    ''' </summary>
    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance

      Select Case other.QC_Type
        Case GH_QuickCastType.col
          Dim col As Color = other.QC_Col()

          Dim f As Double = 1.0 / 255.0

          ' Bytes are widened to Short so that a negative difference such as 0 - 255 = -255 stays
          ' representable before Math.Abs is applied.
          Dim rr As Double = f * (Math.Abs(CShort(m_value.R) - CShort(col.R)))
          Dim rg As Double = f * (Math.Abs(CShort(m_value.G) - CShort(col.G)))
          Dim rb As Double = f * (Math.Abs(CShort(m_value.B) - CShort(col.B)))
          Dim ra As Double = f * (Math.Abs(CShort(m_value.A) - CShort(col.A)))

          Return Math.Sqrt(rr * rr + rg * rg + rb * rb + ra * ra)

        Case Else
          Throw New InvalidOperationException("GH_Colour.QC_Distance cannot be called with a parameter of type " + other.GetType().FullName)
      End Select
    End Function
    ''' <summary>
    ''' Returns False only for opaque black; transparent black (ARGB 0) differs from black's ARGB
    ''' value and so gives True.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Color equality also compares known-colour identity and name, so the ARGB values are compared instead.
      Return m_value.ToArgb() <> Color.Black.ToArgb()
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("GH_Colour cannot be cast to Grasshopper.Kernel.Types.Complex")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Colour cannot be cast to Rhino.Geometry.Matrix")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' ToArgb packs alpha into the top byte, so every opaque colour yields a negative integer;
      ' opaque white gives -1.
      Return m_value.ToArgb()
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("GH_Colour cannot be cast to Grasshopper.Kernel.Types.Complex")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatColour(m_value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Dim pt As Point3d
      ' The colour-to-point mapping is left to GH_Convert at the Secondary conversion level.
      GH_Convert.ToPoint3d(m_value, pt, GH_Conversion.Secondary)
      Return pt
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Dim v As Vector3d
      GH_Convert.ToVector3d(m_value, v, GH_Conversion.Secondary)
      Return v
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Return m_value
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Colour cannot be cast to Rhino.Geometry.Interval")
    End Function
    ''' <summary>
    ''' Items of another QuickCast type are ordered by their QC_Type values alone. Two colours are
    ''' compared channel by channel in R, G, B, A order, and the first unequal channel decides, so
    ''' (10,200,0,255) sorts before (11,0,0,0).
    ''' </summary>
    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo

      If QC_Type <> other.QC_Type Then Return QC_Type.CompareTo(other.QC_Type)

      Dim comp As Integer
      comp = m_value.R.CompareTo(other.QC_Col.R) : If comp <> 0 Then Return comp

      comp = m_value.G.CompareTo(other.QC_Col.G) : If comp <> 0 Then Return comp

      comp = m_value.B.CompareTo(other.QC_Col.B) : If comp <> 0 Then Return comp

      comp = m_value.A.CompareTo(other.QC_Col.A) : If comp <> 0 Then Return comp

      Return 0
    End Function
#End Region

#Region " IO methods "
    ''' <summary>
    ''' Stores only the colour, under the key "color", which Read uses in turn.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetDrawingColor("color", m_value)
      Return True
    End Function
    ''' <summary>
    ''' Reads back the key written by Write and reports success unconditionally.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      m_value = reader.GetDrawingColor("color")
      Return True
    End Function
#End Region

#Region " IGH_ItemDescription "
    ''' <summary>
    ''' These interface members are Private, so they are reachable only through an
    ''' IGH_ItemDescription reference.
    ''' </summary>
    Private ReadOnly Property Name As String Implements IGH_ItemDescription.Name
      Get
        Return GH_Format.FormatColour(Me.Value)
      End Get
    End Property

    Private ReadOnly Property Description As String Implements IGH_ItemDescription.Description
      Get
        Return Me.TypeDescription
      End Get
    End Property

    Private ReadOnly Property Identity As String Implements IGH_ItemDescription.Identity
      Get
        Dim knownName As String = Nothing
        ' Prefers a known colour name when GH_Format finds one, and otherwise falls back to the
        ' hexadecimal form.
        If Not GH_Format.TryGetName(Me.Value, knownName) Then Return GH_Format.FormatColourHex(Me.Value)
        Return knownName
      End Get
    End Property

    Private Function GetTypeIcon(size As Size) As Bitmap Implements IGH_ItemDescription.GetTypeIcon
      Return My.Resources.Res_ObjectIcons.Param_Colour_24x24
    End Function

    ''' <summary>
    ''' Fills area with the current colour at the given alpha and always reports that it drew.
    ''' </summary>
    Private Function Render(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean Implements IGH_ItemDescription.Render
      GH_GraphicsUtil.RenderSolidBackground(graphics, area, alpha, Me.Value)
      Return True
    End Function
#End Region

#Region " Proxy class "
    ''' <summary>
    ''' Property-grid proxy in which every setter writes a new Color to Owner.Value.
    ''' RefreshProperties.All makes the grid re-read all properties, so changing the integer or one
    ''' channel also updates the other fields on screen.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Colour)

      Sub New(Value As GH_Colour)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString(in_ As String) As Boolean
        Dim col As Color
        ' Updates the owner only when parsing succeeds; on failure the previous colour is kept,
        ' and False tells the caller the text was rejected.
        If GH_Convert.ToColor(in_, col, GH_Conversion.Secondary) Then
          Owner.Value = col
          Return True
        End If
        Return False
      End Function

      <Description("The integer representation of this colour")>
      <Category("Colour")>
      <DisplayName("Integer")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property ARGB_Integer() As Integer
        Get
          Return Owner.Value.ToArgb()
        End Get
        Set(ByVal value As Integer)
          ' Color.FromArgb(Integer) accepts any 32-bit value, so no clamping is needed here,
          ' unlike in the channel setters.
          Owner.Value = Color.FromArgb(value)
          UserString = Nothing
        End Set
      End Property

      <Description("The colour itself")>
      <Category("Colour")>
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

      <Description("The amount of red")>
      <Category("Channels")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Red() As Integer
        Get
          Return Owner.Value.R
        End Get
        Set(ByVal value As Integer)
          ' Clamps into 0 to 255 because Color.FromArgb throws ArgumentException outside that
          ' range; entering 300 stores 255 and -5 stores 0. The other three channels are copied
          ' from the current value.
          Dim n_val As Integer = value
          n_val = Math.Max(n_val, 0)
          n_val = Math.Min(n_val, 255)

          Owner.Value = Color.FromArgb(Owner.Value.A, n_val, Owner.Value.G, Owner.Value.B)
          UserString = Nothing
        End Set
      End Property

      <Description("The amount of green")>
      <Category("Channels")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Green() As Integer
        Get
          Return Owner.Value.G
        End Get
        Set(ByVal value As Integer)
          ' Same clamping as Red; only the green channel is replaced.
          Dim n_val As Integer = value
          n_val = Math.Max(n_val, 0)
          n_val = Math.Min(n_val, 255)

          Owner.Value = Color.FromArgb(Owner.Value.A, Owner.Value.R, n_val, Owner.Value.B)
          UserString = Nothing
        End Set
      End Property


      <Description("The amount of blue")>
      <Category("Channels")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Blue() As Integer
        Get
          Return Owner.Value.B
        End Get
        Set(ByVal value As Integer)
          ' Same clamping as Red; only the blue channel is replaced.
          Dim n_val As Integer = value
          n_val = Math.Max(n_val, 0)
          n_val = Math.Min(n_val, 255)

          Owner.Value = Color.FromArgb(Owner.Value.A, Owner.Value.R, Owner.Value.G, n_val)
          UserString = Nothing
        End Set
      End Property

      <Description("The amount of transparency")>
      <Category("Channels")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Alpha() As Integer
        Get
          Return Owner.Value.A
        End Get
        Set(ByVal value As Integer)
          ' Clamped like the colour channels, where 0 is fully transparent and 255 is opaque.
          Dim n_val As Integer = value
          n_val = Math.Max(n_val, 0)
          n_val = Math.Min(n_val, 255)

          Owner.Value = Color.FromArgb(n_val, Owner.Value.R, Owner.Value.G, Owner.Value.B)
          UserString = Nothing
        End Set
      End Property

    End Class
#End Region

    ''' <summary>
    ''' Each call builds a new proxy bound to this instance, so edits made through it change this
    ''' object's value.
    ''' </summary>
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
  End Class
End Namespace
