' Wraps a single Boolean for the Grasshopper data system, with duplication, text formatting,
' casting, serialization, a property-grid proxy and quick-cast conversions. All members read and
' write the inherited m_value field. CastFrom and the proxy's FromString parse with
' GH_Convert.ToBoolean, while ToString, MutateString and QC_Text format with
' GH_Format.FormatBoolean, so parsing and display share one convention. The quick-cast members map
' the flag to numbers, complex values, text and colours, and reject point, vector and interval
' with InvalidCastException.
Imports System.ComponentModel

Imports GH_IO.Serialization
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel.Parameters.Hints
Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Defines a standard boolean goo type
  ''' </summary>
  Public Class GH_Boolean
    Inherits GH_Goo(Of Boolean)
    Implements IGH_QuickCast

#Region " Constructors "

    ''' <summary>
    ''' Constructs a new empty boolean holder.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Constructs a new boolean holder and assigns a value to it.
    ''' </summary>
    ''' <param name="bool">Value to assign.</param>
    Public Sub New(ByVal bool As Boolean)
      MyBase.New(bool)
    End Sub

    ''' <summary>
    ''' Copy a boolean holder.
    ''' </summary>
    ''' <param name="other">Source boolean holder.</param>
    Public Sub New(ByVal other As GH_Boolean)
      ' Reads the other holder's field directly, so other must not be Nothing.
      MyBase.New(other.m_value)
    End Sub

#End Region

#Region " Properties + Casting "

    ''' <summary>
    ''' Create a new copy of this holder.
    ''' </summary>
    Public Overloads Overrides Function Duplicate() As IGH_Goo
      ' Goes through the typed DuplicateBoolean, which uses the copy constructor.
      Return DuplicateBoolean()
    End Function
    Public Function DuplicateBoolean() As GH_Boolean
      Return New GH_Boolean(Me)
    End Function

    ''' <summary>
    ''' Returns True.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' A Boolean has no invalid state, so every instance reports valid, including one made with
        ' the empty constructor.
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Retrieves a literal string representation of this instance.
    ''' </summary>
    ''' <returns>String representation of the data wrapped by this holder.</returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatBoolean(m_value)
    End Function

    ''' <summary>
    ''' Gets Type description.
    ''' </summary>
    ''' <returns>A short string.</returns>
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "A Boolean value"
      End Get
    End Property
    ''' <summary>
    ''' Gets Type name.
    ''' </summary>
    ''' <returns>A short string.</returns>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Boolean"
      End Get
    End Property

    Public Overloads Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' The parsed result goes straight into m_value; the return value reports whether GH_Convert
      ' accepted the source.
      Return GH_Convert.ToBoolean(source, m_value, GH_Conversion.Both)

    End Function
    Public Overloads Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' Succeeds only when T can hold a Boolean, such as Boolean or Object. The value is boxed
      ' through Object first because a Boolean cannot be converted to an open generic T directly.
      ' Otherwise target is left unchanged and False is returned.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_bool)) Then
        Dim obj As Object = CType(m_value, Boolean)
        target = CType(obj, T)
        Return True
      End If

      Return False

    End Function

#End Region

#Region " IO "

    ''' <summary>
    ''' Serialize this instance to a stream.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Read expects the same key boolean, so the two must change together.
      writer.SetBoolean("boolean", m_value)
      Return True
    End Function

    ''' <summary>
    ''' Deserialize this instance from a stream.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      m_value = reader.GetBoolean("boolean")
      Return True
    End Function

#End Region

#Region " Proxy "

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Boolean)

      Public Sub New(ByVal Value As GH_Boolean)
        MyBase.New(Value)
        ' A proxy starts valid because it wraps an existing value; only a failed FromString marks
        ' it invalid.
        m_valid = True
      End Sub

      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim flag As Boolean
        ' The owner's value changes only on a successful parse; on failure it keeps its old value.
        If GH_Convert.ToBoolean([in], flag, GH_Conversion.Both) Then
          m_owner.Value = flag
          m_valid = True
        Else
          m_valid = False
        End If
        Return m_valid
      End Function
      Public Overrides Function MutateString(ByVal [in] As String) As String
        Dim flag As Boolean
        ' Recognised text is normalised to the standard Boolean format; unrecognised text is
        ' returned as typed.
        If GH_Convert.ToBoolean([in], flag, GH_Conversion.Both) Then
          Return GH_Format.FormatBoolean(flag)
        Else
          Return [in]
        End If
      End Function

      <Category("Properties")> _
      <Description("Boolean flag")> _
      <DisplayName("Value")> _
      Public ReadOnly Property BooleanValue() As String
        Get
          ' Shows Invalid after a failed FromString, even though the owner still holds its earlier
          ' value.
          If Not Valid Then Return "Invalid"
          Select Case m_owner.Value
            Case True : Return "True"
            Case Else : Return "False"
          End Select
        End Get
      End Property

      Public Overrides ReadOnly Property Valid() As Boolean
        Get
          Return m_valid
        End Get
      End Property
    End Class
#End Region

#Region " QuickCasting operators "

    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.bool
      End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return m_value
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      If m_value Then
        ' True maps to 1 + 1i with both parts set; False maps to zero.
        Return New Complex(1.0, 1.0)
      Else
        Return New Complex(0.0, 0.0)
      End If
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' Numeric casts use 1 for True and 0 for False.
      If m_value Then
        Return 1
      Else
        Return 0
      End If
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      If m_value Then
        Return 1.0
      Else
        Return 0.0
      End If
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatBoolean(m_value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Throw New System.InvalidCastException("GH_Boolean cannot be cast to Rhino.Geometry.Point3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New System.InvalidCastException("GH_Boolean cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      ' True maps to white and False to black.
      If m_value Then
        Return Color.White
      Else
        Return Color.Black
      End If
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New System.InvalidCastException("GH_Boolean cannot be cast to Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Compares against the other item's Boolean view, so any quick-cast type can be compared;
      ' False sorts before True, so False against True returns a negative number.
      Return m_value.CompareTo(other.QC_Bool)
    End Function

#End Region

  End Class

End Namespace
