' Wraps a Rhino gradient ColorStop, a colour plus a position, as Grasshopper data that can be
' cast, compared, displayed and saved. A NaN position marks a stop built from a bare colour, and
' ToString shows the position only when it is a number. CastFrom fills the stop from a colour or a
' number, and CastTo hands out the whole stop, its colour or its position. The quick-cast members
' let generic sorting and distance code treat the stop as a colour. Write and Read use the same
' two keys and must stay in step.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Types.Transforms
Imports Rhino
Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display
  Public NotInheritable Class DisplayColorStop
    Inherits GH_Goo(Of ColorStop)
    Implements IGH_QuickCast

    Public Sub New()
      MyBase.New
    End Sub

    Public Sub New(ByVal colour As ColorStop)
      MyBase.New(colour)
    End Sub

    ''' <summary>
    ''' Builds the copy from the other stop's Value; Duplicate and DuplicateColorStop both go
    ''' through here.
    ''' </summary>
    Public Sub New(ByVal other As DisplayColorStop)
      MyBase.New(other.Value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateColorStop
    End Function

    Public Function DuplicateColorStop() As DisplayColorStop
      Return New DisplayColorStop(Me)
    End Function

    ''' <summary>
    ''' Validity depends only on the colour, so a stop with any position, NaN included, is valid
    ''' while its colour is not empty.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return Not m_value.Color.IsEmpty
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If Me.IsValid Then Return String.Empty
        Return "Colour stop is empty."
      End Get
    End Property

    ''' <summary>
    ''' A stop cast from a colour has a NaN position and prints just the colour; any numeric
    ''' position is appended in parentheses after the colour.
    ''' </summary>
    Public Overrides Function ToString() As String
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
    ''' Colour is tried first, so input that converts both to a colour and to a number becomes a
    ''' colour stop with a NaN position; only a number becomes a grey stop.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean

      If GH_Convert.ToColor(source, m_value.Color, GH_Conversion.Both) Then
        m_value.Position = Double.NaN
        Return True
      End If

      If GH_Convert.ToDouble(source, m_value.Position, GH_Conversion.Both) Then
        ' Example: 1.5 clamps to 1 and gives white at position 1, 0.25 gives a grey with every
        ' channel at 0.25 at position 0.25, and -2 clamps to 0 and gives black.
        m_value.Position = Rhino.RhinoMath.Clamp(m_value.Position, 0, 1)
        m_value.Color = New ColorRGBA(m_value.Position, m_value.Position, m_value.Position)
        Return True
      End If

      Return False

    End Function

    ''' <summary>
    ''' Targets are tried in order, so a type that could hold several of these, such as Object,
    ''' receives the whole ColorStop. Double and GH_Number targets get the position, which is NaN
    ''' for a stop cast from a colour.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If GetType(T).IsAssignableFrom(GetType(ColorStop)) Then
        Dim obj As Object = m_value
        target = CType(obj, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GetType(Color)) Then
        Dim obj As Object = m_value.Color
        target = CType(obj, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GetType(GH_Colour)) Then
        Dim obj As Object = New GH_Colour(m_value.Color)
        target = CType(obj, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GetType(Double)) Then
        Dim obj As Object = CDbl(m_value.Position)
        target = CType(obj, T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GetType(GH_Number)) Then
        Dim obj As Object = New GH_Number(m_value.Position)
        target = CType(obj, T)
        Return True
      End If

      Return False

    End Function

    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.col
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return m_value.GetHashCode()
    End Function

    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Select Case other.QC_Type
        Case GH_QuickCastType.col
          Dim col As Color = other.QC_Col
          ' Each RGBA channel difference is scaled to 0..1 and the result is their Euclidean
          ' length, ranging from 0 to 2. Example: opaque black against opaque white gives 1 for
          ' red, green and blue and 0 for alpha, so the distance is the square root of 3, about
          ' 1.732. Position plays no part.
          Dim d As Double = 1 / 255.0
          Dim dr As Double = d * Math.Abs(CInt(m_value.Color.R) - CInt(col.R))
          Dim dg As Double = d * Math.Abs(CInt(m_value.Color.G) - CInt(col.G))
          Dim db As Double = d * Math.Abs(CInt(m_value.Color.B) - CInt(col.B))
          Dim da As Double = d * Math.Abs(CInt(m_value.Color.A) - CInt(col.A))
          Return Math.Sqrt(dr * dr + dg * dg + db * db + da * da)
        Case Else
          Throw (New InvalidOperationException("GH_DisplayColourStop.QC_Distance cannot be called with a parameter of type " + other.GetType.FullName))
      End Select
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return (Not m_value.Color.IsEmpty)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw (New InvalidCastException("GH_DisplayColourStop cannot be cast to Grasshopper.Kernel.Types.Complex"))
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Function QC_Matrix() As Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw (New InvalidCastException("GH_DisplayColourStop cannot be cast to Rhino.Geometry.Matrix"))
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' Returns the colour packed as an ARGB integer, not the position.
      Return m_value.Color.ToArgb
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw (New InvalidCastException("GH_DisplayColourStop cannot be cast to Double"))
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatColour(m_value.Color)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Function QC_Pt() As Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      Dim rc As New Geometry.Point3d
      ' Uses the secondary conversion level on the wrapped ColorStop and returns rc whatever the
      ' conversion reports.
      GH_Convert.ToPoint3d(Me.m_value, rc, GH_Conversion.Secondary)
      Return rc
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Function QC_Vec() As Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Dim rc As New Geometry.Vector3d
      GH_Convert.ToVector3d(Me.m_value, rc, GH_Conversion.Secondary)
      Return rc
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      Return m_value.Color
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> Public Function QC_Interval() As Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_DisplayColourStop cannot be cast to Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Values of another quick-cast type are ordered by their type enum. Colours are ordered by
      ' R, then G, then B, then A, with the first differing channel deciding, so two stops with
      ' the same colour at different positions compare as 0.
      If Not (QC_Type = other.QC_Type) Then Return CInt(QC_Type).CompareTo(other.QC_Type)
      Dim result As Integer

      result = m_value.Color.R.CompareTo(other.QC_Col.R)
      If Not (result = 0) Then Return result
      result = m_value.Color.G.CompareTo(other.QC_Col.G)
      If Not (result = 0) Then Return result
      result = m_value.Color.B.CompareTo(other.QC_Col.B)
      If Not (result = 0) Then Return result
      result = m_value.Color.A.CompareTo(other.QC_Col.A)
      If Not (result = 0) Then Return result
      Return 0
    End Function

    ''' <summary>
    ''' Read looks up the same "color" and "position" keys, so renaming one side breaks loading of
    ''' saved data. A NaN position is written as it is.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean

      writer.SetDrawingColor("color", m_value.Color)
      writer.SetDouble("position", m_value.Position)
      Return True

    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean

      m_value.Color = reader.GetDrawingColor("color")
      m_value.Position = reader.GetDouble("position")
      Return True

    End Function

  End Class
End Namespace
