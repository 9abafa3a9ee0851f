' Wraps a System.Drawing.Color as Grasshopper data, covering validity, text, casting to and from
' other types, quick casts, archiving and an editable proxy. An empty colour counts as invalid, so
' the parameterless constructor yields an invalid value until one is assigned. Quick casts give
' the packed ARGB integer, text, point and vector conversions and the colour itself, and throw for
' complex, number and interval. Sorting compares brightness only. The private proxy lets a
' property grid edit the colour as a whole, as one ARGB integer, or as four channels clamped to
' 0..255, writing each change back to the owner.
Imports System
Imports System.Drawing

Imports GH_IO

Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Parameters.Hints

Imports Rhino.Geometry


Namespace Grasshopper.Kernel.Types
  Public Class GH_Colour
    Inherits GH_Goo(Of Color)
    Implements IGH_QuickCast

#Region "Constructors"

    Public Sub New()
    End Sub
    Public Sub New(ByVal colour As Color)
      m_value = colour
    End Sub
    Public Sub New(ByVal other As GH_Colour)
      ' Copies the other instance's Value, so other must not be Nothing.
      m_value = other.Value
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateColour()
    End Function

    Function DuplicateColour() As GH_Colour
      Return New GH_Colour(Me)
    End Function

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Only Color.Empty counts as unset; transparent black from Color.FromArgb(0) is not Empty
        ' and is therefore valid.
        Return (Not m_value.IsEmpty)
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

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean

      ' Converts straight into m_value by reference; GH_Conversion.Both allows both primary and
      ' secondary conversions.
      Return GH_Convert.ToColor(source, m_value, GH_Conversion.Both)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' True when T is Color or any type Color is assignable to, such as Object; the value is
      ' boxed so DirectCast can return it as T.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_color)) Then
        Dim objectValue As Object = m_value
        target = DirectCast(objectValue, T)
        Return True
      End If
      Return False
    End Function

#End Region

#Region "Quick Cast"

    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.col
      End Get
    End Property

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
     <System.ComponentModel.Browsable(False)> _
     Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Color equality also compares known-colour state, so an opaque black built with
      ' Color.FromArgb differs from Color.Black and gives True.
      Return Not (m_value = Color.Black)
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
     <System.ComponentModel.Browsable(False)> _
     Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("GH_Colour cannot be cast to Grasshopper.Kernel.Types.Complex")
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' The four channels are packed into one signed 32-bit value, e.g. opaque red (A=255, R=255,
      ' G=0, B=0) gives -65536.
      Return m_value.ToArgb()
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      ' There is no numeric reading of a colour, so this always throws.
      Throw New InvalidCastException("GH_Colour cannot be cast to Grasshopper.Kernel.Types.Complex")
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatColour(m_value)
    End Function

    'valid conversion, limited
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Dim pt As New Point3d
      ' Only secondary conversion is allowed, and the converter's Boolean result is not checked;
      ' pt starts at the origin.
      GH_Convert.ToPoint3d(m_value, pt, GH_Conversion.Secondary)
      Return pt
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Dim vec As New Vector3d
      ' Same pattern as QC_Pt, with the vector starting as the zero vector.
      GH_Convert.ToVector3d(m_value, vec, GH_Conversion.Secondary)
      Return vec
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Return m_value
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Colour cannot be cast to Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' other must support QC_Col; any exception it throws propagates to the caller.
      Dim col As Color = other.QC_Col()
      ' Compares HSL brightness only, so colours with equal brightness tie, e.g. pure red and pure
      ' green both have brightness 0.5 and compare as 0.
      Return m_value.GetBrightness().CompareTo(col.GetBrightness())
    End Function

#End Region

#Region "IO"

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The "color" key must match the one Read uses.
      writer.SetDrawingColor("color", m_value)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Read always reports success; it does not check whether the key exists.
      m_value = reader.GetDrawingColor("color")
      Return True
    End Function

#End Region

#Region "UI elements"

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Colour)

      Public Sub New(ByVal Value As GH_Colour)
        MyBase.New(Value)
      End Sub
      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim col As New Color
        ' The owner changes only when parsing succeeds; otherwise the value is left alone and
        ' False is returned.
        If GH_Convert.ToColor([in], col, GH_Conversion.Secondary) Then
          m_owner.Value = col : Return True
        End If
        Return False
      End Function

      <System.ComponentModel.Category("Colour"), _
      System.ComponentModel.Description("The integer representation of this colour"), _
      System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All), _
      System.ComponentModel.DisplayName("Integer")> _
      Public Property ARGB_Integer() As Integer
        Get
          Return m_owner.Value.ToArgb
        End Get
        Set(ByVal value As Integer)
          ' Any 32-bit integer is accepted, including negative ones; -65536 becomes opaque red.
          m_owner.Value = Color.FromArgb(value)
          ' Every property setter in this proxy clears m_userstring after changing the owner's
          ' value.
          m_userstring = String.Empty
        End Set
      End Property

      <System.ComponentModel.Category("Colour"), _
       System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All), _
       System.ComponentModel.Description("The colour itself")> _
      Public Property Colour() As Color
        Get
          ' Returns the owner's colour unchanged, so the grid shows its own colour editor for it.
          Return m_owner.Value
        End Get
        Set(ByVal value As Color)
          m_owner.Value = value
          m_userstring = String.Empty
        End Set
      End Property

      <System.ComponentModel.Description("The amount of red"), _
      System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All), _
      System.ComponentModel.Category("Channels")> _
      Public Property Red() As Integer
        Get
          Return m_owner.Value.R
        End Get
        Set(ByVal value As Integer)
          Dim val As Integer = value
          ' Values are clamped before use because Color.FromArgb throws for channels outside
          ' 0..255, e.g. 300 becomes 255 and -5 becomes 0; the other three channels are kept.
          val = Math.Max(val, 0)
          val = Math.Min(val, 255)
          m_owner.Value = Color.FromArgb(m_owner.Value.A, val, m_owner.Value.G, m_owner.Value.B)
          m_userstring = String.Empty
        End Set
      End Property

      <System.ComponentModel.Description("The amount of green"), _
      System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All), _
      System.ComponentModel.Category("Channels")> _
      Public Property Green() As Integer
        Get
          Return m_owner.Value.G
        End Get
        Set(ByVal value As Integer)
          Dim val As Integer = value
          val = Math.Max(val, 0)
          val = Math.Min(val, 255)
          ' Same clamping as Red, replacing only the green channel.
          m_owner.Value = Color.FromArgb(m_owner.Value.A, m_owner.Value.R, val, m_owner.Value.B)
          m_userstring = String.Empty
        End Set
      End Property

      <System.ComponentModel.Description("The amount of blue"), _
      System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All), _
      System.ComponentModel.Category("Channels")> _
      Public Property Blue() As Integer
        Get
          Return m_owner.Value.B
        End Get
        Set(ByVal value As Integer)
          Dim val As Integer = value
          val = Math.Max(val, 0)
          val = Math.Min(val, 255)
          ' Same clamping as Red, replacing only the blue channel.
          m_owner.Value = Color.FromArgb(m_owner.Value.A, m_owner.Value.R, m_owner.Value.G, val)
          m_userstring = String.Empty
        End Set
      End Property

      <System.ComponentModel.Description("The amount of transparency"), _
      System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All), _
      System.ComponentModel.Category("Channels")> _
      Public Property Alpha() As Integer
        Get
          Return m_owner.Value.A
        End Get
        Set(ByVal value As Integer)
          Dim val As Integer = value
          val = Math.Max(val, 0)
          val = Math.Min(val, 255)
          ' Same clamping as Red; alpha 0 gives full transparency while R, G and B are kept.
          m_owner.Value = Color.FromArgb(val, m_owner.Value.R, m_owner.Value.G, m_owner.Value.B)
          m_userstring = String.Empty
        End Set
      End Property

    End Class

#End Region

  End Class
End Namespace
