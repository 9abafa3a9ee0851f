' Wraps a gradient colour stop (a colour plus a position) as Grasshopper data so it can be
' validated, shown, cast, compared and saved. A stop built from a plain colour gets a NaN
' position, and ToString uses that NaN to leave the position out. The quick-cast members treat the
' stop as a colour. Distance and ordering look only at the RGBA channels, and casts to complex,
' matrix, number and interval throw. Write and Read store the colour and the position under fixed
' keys.
Imports System.ComponentModel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Display
Imports Rhino.Geometry
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Display
  Public NotInheritable Class GH_DisplayColorStop
    Inherits GH_Goo(Of ColorStop)
    Implements IGH_QuickCast

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(colour As ColorStop)
      MyBase.New(colour)
    End Sub

    ''' <summary>
    ''' Copies through other.Value; Duplicate and DuplicateColorStop both go through this
    ''' constructor.
    ''' </summary>
    Public Sub New(other As GH_DisplayColorStop)
      MyBase.New(other.Value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateColorStop()
    End Function

    Public Function DuplicateColorStop() As GH_DisplayColorStop
      Return New GH_DisplayColorStop(Me)
    End Function

    ''' <summary>
    ''' A stop counts as valid whenever its colour is not Color.Empty, and the position is not
    ''' checked.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return Not m_value.Color.IsEmpty
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return If(IsValid, String.Empty, "Colour stop is empty.")
      End Get
    End Property

    Public Overrides Function ToString() As String
      ' A NaN position marks a stop with no position, such as one made by CastFrom, so only the
      ' colour is printed.
      If Double.IsNaN(m_value.Position) Then
        Return GH_Format.FormatColour(m_value.Color)
      Else
        Return String.Format("{0} (P={1})", GH_Format.FormatColour(m_value.Color), GH_Format.FormatDouble(m_value.Position))
      End If
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A Gradient colour stop"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Colour Stop"
      End Get
    End Property

    ''' <summary>
    ''' Any input that GH_Convert can turn into a colour, by primary or secondary conversion,
    ''' becomes a stop with a NaN position. The old position is not kept.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      If GH_Convert.ToColor(source, m_value.Color, GH_Conversion.Both) Then
        m_value.Position = Double.NaN
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' The whole stop is offered before its colour. For example, Q = Object receives the ColorStop,
    ''' not the Drawing.Color.
    ''' </summary>
    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      If GetType(Q).IsAssignableFrom(GetType(ColorStop)) Then
        target = DirectCast(DirectCast(m_value, Object), Q)
        Return True
      End If

      If GetType(Q).IsAssignableFrom(GetType(Drawing.Color)) Then
        target = DirectCast(DirectCast(m_value.Color, Object), Q)
        Return True
      End If

      Return False
    End Function

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.col
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return m_value.GetHashCode()
    End Function

    ''' <summary>
    ''' Each RGBA difference is scaled to 0..1, and the result is their Euclidean length, which
    ''' ranges from 0 to 2. For example, opaque red (255,0,0,255) against opaque black (0,0,0,255)
    ''' gives rErr = 1 and the other errors 0, so the distance is 1. Any non-colour quick-cast type
    ''' throws.
    ''' </summary>
    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Select Case other.QC_Type
        Case GH_QuickCastType.col
          Dim otherColour As Drawing.Color = other.QC_Col()
          Dim factor As Double = 1.0 / 255.0
          Dim rErr As Double = factor * Math.Abs(CInt(m_value.Color.R) - otherColour.R)
          Dim gErr As Double = factor * Math.Abs(CInt(m_value.Color.G) - otherColour.G)
          Dim bErr As Double = factor * Math.Abs(CInt(m_value.Color.B) - otherColour.B)
          Dim aErr As Double = factor * Math.Abs(CInt(m_value.Color.A) - otherColour.A)
          Return Math.Sqrt((rErr * rErr) + (gErr * gErr) + (bErr * bErr) + (aErr * aErr))

        Case Else
          Throw New InvalidOperationException("GH_DisplayColourStop.QC_Distance cannot be called with a parameter of type " & other.GetType().FullName)
      End Select
    End Function

    ''' <summary>
    ''' True exactly when IsValid is true.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return Not m_value.Color.IsEmpty
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("GH_DisplayColourStop cannot be cast to Grasshopper.Kernel.Types.Complex")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_DisplayColourStop cannot be cast to Rhino.Geometry.Matrix")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' Returns the packed 32-bit ARGB value of the colour, and the position is dropped.
      Return m_value.Color.ToArgb()
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("GH_DisplayColourStop cannot be cast to Double")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatColour(m_value.Color)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      ' The conversion result is ignored, so if it fails the default Point3d is returned.
      Dim pt As Point3d
      GH_Convert.ToPoint3d(m_value, pt, GH_Conversion.Secondary)
      Return pt
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      ' As with QC_Pt, a failed conversion leaves the default Vector3d.
      Dim vec As Vector3d
      GH_Convert.ToVector3d(m_value, vec, GH_Conversion.Secondary)
      Return vec
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Col() As Drawing.Color Implements IGH_QuickCast.QC_Col
      Return m_value.Color
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_DisplayColourStop cannot be cast to Rhino.Geometry.Interval")
    End Function

    ''' <summary>
    ''' Values of a different quick-cast type are ordered by the enum value of their type. Colours
    ''' are ordered by R, then G, B and A, so two stops of equal colour at different positions
    ''' compare as 0.
    ''' </summary>
    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      If QC_Type <> other.QC_Type Then
        Return QC_Type.CompareTo(other.QC_Type)
      End If

      Dim diff As Integer = m_value.Color.R.CompareTo(other.QC_Col().R)
      If diff <> 0 Then
        Return diff
      End If

      diff = m_value.Color.G.CompareTo(other.QC_Col().G)
      If diff <> 0 Then
        Return diff
      End If

      diff = m_value.Color.B.CompareTo(other.QC_Col().B)
      If diff <> 0 Then
        Return diff
      End If

      diff = m_value.Color.A.CompareTo(other.QC_Col().A)
      If diff <> 0 Then
        Return diff
      End If

      Return 0
    End Function

    ''' <summary>
    ''' Both fields are written every time, including a NaN position. Read expects the same "color"
    ''' and "position" keys.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetDrawingColor("color", m_value.Color)
      writer.SetDouble("position", m_value.Position)
      Return True
    End Function

    ''' <summary>
    ''' Overwrites both fields from the reader and always reports success.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      m_value.Color = reader.GetDrawingColor("color")
      m_value.Position = reader.GetDouble("position")
      Return True
    End Function
  End Class

End Namespace
