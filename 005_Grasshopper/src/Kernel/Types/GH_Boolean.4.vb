Imports System
Imports System.Drawing
Imports System.ComponentModel

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Imports GH_IO
Imports GH_IO.Serialization
Imports GH_IO.Types


Namespace Grasshopper.Kernel.Types

  ' Represents Boolean values in Grasshopper.  Boolean values can be true or false, yes or no, etc.

  ''' <summary>
  ''' GH_Boolean - Provides a native interface for Boolean values 
  ''' in Grasshopper.
  ''' </summary>
  Public Class GH_Boolean
    Inherits GH_Goo(Of Boolean)
    Implements IGH_QuickCast

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the GH_Boolean class.
    ''' </summary>
    ''' <param name="bool"></param>
    Public Sub New(bool As Boolean)
      MyBase.New(bool)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the GH_Boolean class (duplicate).
    ''' </summary>
    ''' <param name="other">GH_Boolean to duplicate.</param>
    Public Sub New(other As GH_Boolean)
      ' Other must not be Nothing, because its field is read directly.
      MyBase.New(other.m_value)
    End Sub

    ''' <summary>
    ''' Creates a shallow duplicate of this instance.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateBoolean()
    End Function

    Public Function DuplicateBoolean() As GH_Boolean
      Return New GH_Boolean(Me)
    End Function

    ''' <summary>
    ''' Gets a value indicating whether or not this Bool is valid.
    ''' </summary>
    ''' <value>
    ''' Always returns true for Booleans.
    ''' </value>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Both values count as valid, since a boolean has no unset state.
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Gets a string representation of the boolean value.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatBoolean(m_value)
    End Function

    ''' <summary>
    ''' Provides a name for the type of this object.
    ''' </summary>
    ''' <value>
    ''' The name of the object type.
    ''' </value>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "一个布尔值"
      End Get
    End Property

    ''' <summary>
    ''' Gets the name of this type of Goo.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Boolean"
      End Get
    End Property

    ''' <summary>
    ''' Try to cast some data to this class.
    ''' </summary>
    ''' <param name="source">Source to convert from.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' The conversion writes its result straight into the stored value.
      Return GH_Convert.ToBoolean(source, m_value, GH_Conversion.Both)
    End Function
    ''' <summary>
    ''' Try to cast this objects data to something else
    ''' </summary>
    ''' <typeparam name="T">Target type. This type must be assignable to IGH_Goo.</typeparam>
    ''' <param name="target">Variable to store the result in.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_bool)) Then
        Dim obj = CObj(m_value)
        target = DirectCast(obj, T)
        Return True
      End If

      Return False

    End Function

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.bool
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return m_value.GetHashCode()
    End Function
    Public Function QC_Distance(other As IGH_QuickCast) As Double _
                         Implements IGH_QuickCast.QC_Distance
      ' The distance to another boolean is 0 when they are equal and 1 otherwise. Against numbers,
      ' True counts as 1 and False as 0, so True against 3 gives 2.
      Dim tp = other.QC_Type
      Select Case (tp)
        Case GH_QuickCastType.bool
          Dim otherBool As Boolean = other.QC_Bool()
          If (otherBool = m_value) Then
            Return 0
          Else
            Return 1
          End If
        Case GH_QuickCastType.int
          Return Math.Abs(other.QC_Int() - QC_Int())
        Case GH_QuickCastType.num
          Return Math.Abs(other.QC_Num() - QC_Num())
        Case GH_QuickCastType.text
          ' For text, the distance comes from the string itself, measured against "True" or
          ' "False".
          If (m_value) Then
            Return other.QC_Distance(New GH_String("True"))
          End If
          Return other.QC_Distance(New GH_String("False"))
        Case Else
          Throw New InvalidOperationException("GH_Boolean.QC_Distance不能被此类型参数调用，类型为 " + other.GetType().FullName)
      End Select
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return m_value
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      If (m_value) Then
        ' True maps to 1 + 0i. False maps to zero.
        Return New Complex(1, 0)
      End If
      Return New Complex(0, 0)
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      If (m_value) Then
        Return 1
      End If
      Return 0
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      If (m_value) Then
        Return 1.0
      End If
      Return 0
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatBoolean(m_value)
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Boolean不能转换为Rhino.Geometry.Point3d")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Boolean不能转换为Rhino.Geometry.Vector3d")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      ' True gives white and False gives black.
      If (m_value) Then
        Return Color.White
      End If
      Return Color.Black
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Boolean不能转换为Rhino.Geometry.Interval")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Boolean不能转换为Rhino.Geometry.Matrix")
    End Function
    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer _
                         Implements IGH_QuickCast.QC_CompareTo
      ' Values of different types sort by type. Within booleans, False sorts before True.
      If (QC_Type <> other.QC_Type) Then
        Return QC_Type.CompareTo(other.QC_Type)
      End If

      ' A matching type is taken to mean the other value can answer QC_Bool.
      Return m_value.CompareTo(other.QC_Bool())
    End Function

    ''' <summary>
    ''' Writes this Bool to a GH_IWriter object.
    ''' </summary>
    ''' <param name="writer">Writer to use.</param>
    ''' <returns>False on IO error, True on success.</returns>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Read expects this same "boolean" key.
      writer.SetBoolean("boolean", m_value)
      Return True
    End Function

    ''' <summary>
    ''' Reads this Bool from a GH_IReader object.
    ''' </summary>
    ''' <param name="reader">Reader to use.</param>
    ''' <returns>False on IO error, True on success.</returns>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      m_value = reader.GetBoolean("boolean")
      Return True
    End Function


    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

#Region "Proxy Class"

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Boolean)

      Public Sub New(ByVal Value As GH_Boolean)
        MyBase.New(Value)
        ' The proxy starts out valid. Only a failed FromString clears this flag.
        MyBase.m_valid = True
      End Sub
      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim tmp As Boolean
        ' If parsing fails, the owner keeps its value and only the valid flag drops.
        If (GH_Convert.ToBoolean([in], tmp, GH_Conversion.[Both])) Then
          Owner.Value = tmp
          MyBase.m_valid = True
        Else
          MyBase.m_valid = False
        End If
        Return MyBase.m_valid
      End Function
      Public Overrides Function MutateString(ByVal [in] As String) As String
        Dim tmp As Boolean
        ' Recognised input is rewritten in its standard form. Anything else comes back unchanged,
        ' so the user can keep editing it.
        If (GH_Convert.ToBoolean([in], tmp, GH_Conversion.[Both])) Then
          Return GH_Format.FormatBoolean(tmp)
        Else
          Return [in]
        End If
      End Function

      <Description("Boolean flag"), DisplayName("Value"), Category("Properties")> _
      Public ReadOnly Property BooleanValue As String
        Get
          ' After a failed parse, the panel shows this text instead of the owner's unchanged
          ' value.
          If (Not Valid) Then Return "无效的"

          If (Owner.Value) Then
            Return "True"
          Else
            Return "False"
          End If

        End Get
      End Property

      Public Overrides ReadOnly Property Valid As Boolean
        Get
          Return MyBase.m_valid
        End Get
      End Property

    End Class

#End Region

  End Class


End Namespace
