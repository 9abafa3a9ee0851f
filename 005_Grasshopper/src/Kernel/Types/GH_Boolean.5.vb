' Wraps one Boolean as Grasshopper data, with conversions in and out, quick-cast views for
' comparison and sorting, file storage and an editable proxy. CastFrom defers to
' GH_Convert.ToBoolean, and CastTo succeeds only for targets assignable from GH_TypeLib.t_bool.
' The quick-cast views present True as 1, 1.0, 1+0i and white, and False as 0, 0.0, 0+0i and
' black; point, vector, interval and matrix casts throw. Write and Read store the value under
' "boolean". The nested proxy parses text with the same converter and tracks whether the last
' parse succeeded.
Imports Grasshopper.GUI.Canvas
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Defines a boolean container (true/false)
  ''' </summary>
  Public Class GH_Boolean
    Inherits GH_Goo(Of Boolean)
    Implements IGH_QuickCast

#Region " Taxonomy "
    ''' <summary>
    ''' Initializes a new, empty Boolean wrapper.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new Boolean wrapper around a scalar value.
    ''' </summary>
    ''' <param name="bool">Boolean value to wrap.</param>
    Public Sub New(ByVal [bool] As Boolean)
      MyBase.New([bool])
    End Sub

    Public Sub New(ByVal other As GH_Boolean)
      ' Copies the other wrapper's Boolean field. A Boolean is a value type, so the two wrappers
      ' share nothing afterwards.
      MyBase.New(other.m_value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      ' Duplication goes through the copy constructor.
      Return DuplicateBoolean()
    End Function

    Public Function DuplicateBoolean() As GH_Boolean
      Return New GH_Boolean(Me)
    End Function
#End Region

    ''' <summary>
    ''' Gets a value indicating whether the boolean is valid.
    ''' In reality, a boolean is always valid, since it only has two possible values.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides Function ToString() As String
      ' Uses the same formatter as QC_Text, so ToString and the quick-cast text always match.
      Return GH_Format.FormatBoolean(MyBase.m_value)
    End Function

#Region "Properties"
    ''' <summary>
    ''' Gets a short type description.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "A Boolean value"
      End Get
    End Property
    ''' <summary>
    ''' Gets the Type name.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Boolean"
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Attempts to convert the input into a boolean.
    ''' </summary>
    ''' <param name="source">Input to convert.</param>
    ''' <returns>True if a conversion is possible, False otherwise.</returns>
    ''' <seealso cref="GH_Convert.ToBoolean"/>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' The converter writes directly into m_value through its ByRef argument. Its success flag is
      ' returned unchanged.
      Return GH_Convert.ToBoolean(source, m_value, GH_Conversion.Both)
    End Function
    ''' <summary>
    ''' Attempts to convert this Boolean to the specified data type.
    ''' </summary>
    ''' <param name="target">Target to hold the converted value.</param>
    ''' <returns>True on success, false on error.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' The value is boxed into an Object first so that CType can convert it to the generic T. Any
      ' T not assignable from GH_TypeLib.t_bool returns False and leaves target untouched.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_bool)) Then
        Dim ptr As Object = m_value
        target = CType(ptr, T)
        Return True
      End If

      Return False
    End Function

#Region " IGH_QuickCast Members "

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.bool
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Two wrappers holding the same value return the same hash.
      Return MyBase.m_value.GetHashCode
    End Function
    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      ' The distance depends on the other item's type. Two Booleans give 0 when equal and 1 when
      ' they differ. Integers and numbers give the absolute difference from 1 or 0, so True
      ' against the integer 5 gives 4. Text asks the other item for its distance to the string
      ' "True" or "False". Any other type throws.
      Select Case other.QC_Type
        Case GH_QuickCastType.bool
          If (other.QC_Bool = MyBase.m_value) Then
            Return 0
          Else
            Return 1
          End If
        Case GH_QuickCastType.int
          Return Math.Abs(other.QC_Int - Me.QC_Int)
        Case GH_QuickCastType.num
          Return Math.Abs(other.QC_Num - Me.QC_Num)
        Case GH_QuickCastType.text
          If (m_value) Then
            Return other.QC_Distance(New GH_String("True"))
          Else
            Return other.QC_Distance(New GH_String("False"))
          End If
        Case Else
          Throw New InvalidOperationException("GH_Boolean.QC_Distance cannot be called with a parameter of type " & other.GetType.FullName)
      End Select
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return MyBase.m_value
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      ' True maps to 1 + 0i.
      If (m_value = True) Then
        Return New Complex(1, 0)
      Else
        Return New Complex(0, 0)
      End If
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      If (MyBase.m_value) Then Return 1
      Return 0
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      If (MyBase.m_value) Then Return 1.0
      Return 0.0
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatBoolean(MyBase.m_value)
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Boolean cannot be cast to Rhino.Geometry.Point3d")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Boolean cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      ' True maps to white and False to black.
      If (MyBase.m_value) Then Return Color.White
      Return Color.Black
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Boolean cannot be cast to Rhino.Geometry.Interval")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Boolean cannot be cast to Rhino.Geometry.Matrix")
    End Function

    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Items of different quick-cast types are ordered by type. Two Booleans are compared by
      ' value, and False sorts before True.
      If (QC_Type <> other.QC_Type) Then Return QC_Type.CompareTo(other.QC_Type)
      Return MyBase.m_value.CompareTo(other.QC_Bool)
    End Function

#End Region

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Stores only the Boolean, under "boolean", and Read restores it from the same key.
      writer.SetBoolean("boolean", m_value)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      m_value = reader.GetBoolean("boolean")
      Return True
    End Function

    ''' <summary>
    ''' Editor proxy that reads and writes the owner's value as text.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Boolean)

      Public Sub New(ByVal Value As GH_Boolean)
        MyBase.New(Value)
        ' A new proxy counts as valid until a parse fails.
        m_valid = True
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      ''' <summary>
      ''' On success the parsed value goes into Owner.Value. On failure the owner is left unchanged,
      ''' and the proxy is only marked invalid, which BooleanValue then shows as "Invalid".
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim val As Boolean
        If GH_Convert.ToBoolean([in], val, GH_Conversion.Both) Then
          Owner.Value = val
          m_valid = True
        Else
          m_valid = False
        End If
        Return m_valid
      End Function

      ''' <summary>
      ''' Parseable text is rewritten in the standard Boolean format. Unparseable text is returned
      ''' unchanged.
      ''' </summary>
      Public Overrides Function MutateString(ByVal [in] As String) As String
        Dim val As Boolean
        If GH_Convert.ToBoolean([in], val, GH_Conversion.Both) Then
          Return GH_Format.FormatBoolean(val)
        End If
        Return [in]
      End Function

      <Category("Properties"), Description("Boolean flag"), DisplayName("Value")> _
      Public ReadOnly Property BooleanValue As String
        Get
          ' "Invalid" takes priority over the owner's actual value after a failed parse.
          If Not Valid Then Return "Invalid"
          If Owner.Value Then Return "True"
          Return "False"
        End Get
      End Property

      Public Overrides ReadOnly Property Valid As Boolean
        Get
          Return m_valid
        End Get
      End Property
    End Class

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
  End Class

End Namespace
