Imports System
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Exceptions
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports Rhino.Geometry
Imports System.Windows.Forms
Imports System.ComponentModel
Imports GH_IO.Types
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' 2-state switch type for Grasshopper.
  ''' In Grasshopper Boolean types correspond to state information for Toggles.
  ''' </summary>
  Public Class GH_Boolean : Inherits GH_Goo(Of Boolean) : Implements IGH_QuickCast

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Boolean"/> class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Boolean"/> class.
    ''' </summary>
    ''' <param name="bool">The source Boolean value.</param>
    Public Sub New(ByVal bool As Boolean)
      MyBase.New(bool)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Boolean"/> class as a duplicate of an existing instance.
    ''' </summary>
    ''' <param name="other">The source <see cref="GH_Boolean"/> to duplicate.</param>
    Public Sub New(ByVal other As GH_Boolean)
      ' other must not be Nothing, because its field is read directly.
      MyBase.New(other.m_value)
    End Sub

    ''' <summary>
    ''' IGH_Goo override.
    ''' </summary>
    ''' <returns>A duplicate of this instance.
    '''  </returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateBoolean()
    End Function

    ''' <summary>
    ''' IGH_Goo override.
    ''' </summary>
    ''' <returns>A duplicate of this instance.
    '''  </returns>
    Public Function DuplicateBoolean() As GH_Boolean
      Return New GH_Boolean(Me)
    End Function

    ''' <summary>
    ''' IGH_Goo override.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Both states of a Boolean are meaningful, so a GH_Boolean is always valid.
        Return True
      End Get
    End Property


    ''' <summary>
    ''' IGH_Goo override.
    ''' </summary>
    ''' <returns>A textual representation of this instance.
    '''  </returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatBoolean(Me.m_value)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A Boolean value"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Boolean"
      End Get
    End Property

#Region "Casting methods"

    ''' <summary>
    ''' Overrides the default <see cref="IGH_Goo.CastFrom">CastFrom</see> method, 
    ''' in order to correctly handle constant -> Boolean casts.
    ''' </summary>
    ''' <param name="source">Object to cast from.</param>
    ''' <returns>True if the cast was successful, false otherwise.</returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Both primary and secondary conversions are allowed, so numbers and text can become
      ' booleans.
      Return GH_Convert.ToBoolean(source, m_value, GH_Conversion.Both)
    End Function

    ''' <summary>
    ''' Overrides the default <see cref="IGH_Goo.CastTo">CastTo</see> method, 
    ''' in order to correctly handle Boolean -> constant conversions.
    ''' </summary>
    ''' <typeparam name="Q">Type of target class.</typeparam>
    ''' <param name="target">Target object to cast to.</param>
    ''' <returns>True if the cast was successful, false otherwise.</returns>
    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      ' The cast succeeds only when Q can hold a Boolean, for example Boolean or Object. Otherwise
      ' target is untouched.
      If (GetType(Q).IsAssignableFrom(GH_TypeLib.t_bool)) Then
        Dim ptr As Object = CObj(Me.m_value)
        target = DirectCast(ptr, Q)
        Return True
      End If

      Return False
    End Function

#End Region

#Region "QuickCast methods"

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.bool
      End Get
    End Property

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return Me.Value.GetHashCode()
    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      ' Distances use True = 1 and False = 0. Other types such as points or vectors throw.
      Select Case other.QC_Type
        Case GH_QuickCastType.bool
          ' Two booleans are 0 apart when they are equal and 1 apart when they differ.
          Return If(other.QC_Bool() = Me.m_value, 0.0, 1.0)
        Case GH_QuickCastType.int
          ' For example, True compared with the integer 5 gives a distance of 4.
          Return Math.Abs(other.QC_Int() - Me.QC_Int())
        Case GH_QuickCastType.num
          ' For example, False compared with 2.5 gives a distance of 2.5.
          Return Math.Abs(other.QC_Num() - Me.QC_Num())
        Case GH_QuickCastType.text
          ' The work is handed to the text item, so the string comparison rules decide the
          ' distance to "True" or "False".
          Return If(Me.m_value, other.QC_Distance(New GH_String("True")), other.QC_Distance(New GH_String("False")))
        Case Else
          Throw New InvalidOperationException("GH_Boolean.QC_Distance cannot be called with a parameter of type " & other.GetType().FullName)
      End Select

    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return Me.m_value
    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Return If(Me.m_value, New Complex(1.0, 0.0), New Complex(0.0, 0.0))
    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Return If(Me.m_value, 1, 0)
    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return If(Me.m_value, 1.0, 0.0)
    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatBoolean(Me.m_value)
    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      ' A point has no boolean mapping, so this always throws; QC_Vec, QC_Interval and QC_Matrix
      ' do the same.
      Throw New InvalidCastException("GH_Boolean cannot be cast to Rhino.Geometry.Point3d")
    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Boolean cannot be cast to Rhino.Geometry.Vector3d")
    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      ' True maps to white and False maps to black.
      Return If(Me.m_value, System.Drawing.Color.White, System.Drawing.Color.Black)
    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Boolean cannot be cast to Rhino.Geometry.Interval")
    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Boolean cannot be cast to Rhino.Geometry.Matrix")
    End Function

    ''' <summary>
    ''' IGH_QuickCast override.
    ''' </summary>
    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Items of different quick-cast types are ordered by their type first, so a boolean is never
      ' compared by value with a number here.
      If QC_Type <> other.QC_Type Then Return QC_Type.CompareTo(other.QC_Type)
      ' Within booleans, False sorts before True.
      Return Me.m_value.CompareTo(other.QC_Bool())
    End Function

#End Region

#Region "IO"

    ''' <summary>
    ''' IGH_Goo override. This member should not be considered for type inference.
    ''' </summary>
    ''' <param name="writer">Writer object.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The key "boolean" must match the key used in Read.
      writer.SetBoolean("boolean", Me.m_value)
      Return True
    End Function

    ''' <summary>
    ''' IGH_Goo override. This member should not be considered for type inference.
    ''' </summary>
    ''' <param name="reader">Reader object.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Me.m_value = reader.GetBoolean("boolean")
      Return True
    End Function

#End Region

#Region "Interfaces"

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy : Inherits GH_GooProxy(Of GH_Boolean)
      Private m_valid As Boolean

      Public Sub New(Value As GH_Boolean)
        MyBase.New(Value)
        ' A new proxy starts as valid because the owner always holds a proper Boolean.
        m_valid = True
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString([in] As String) As Boolean

        Dim b As Boolean
        ' Failed parsing leaves the owner's value unchanged and only marks the proxy invalid.
        If GH_Convert.ToBoolean([in], b, GH_Conversion.Both) Then
          Me.Owner.Value = b
          m_valid = True
        Else
          m_valid = False
        End If

        Return m_valid

      End Function

      ''' <summary>
      ''' Parseable input is normalised to the standard boolean text. Anything else is returned
      ''' unchanged so the user can keep editing it.
      ''' </summary>
      Public Overrides Function MutateString([in] As String) As String

        Dim b As Boolean
        If GH_Convert.ToBoolean([in], b, GH_Conversion.Both) Then
          [in] = GH_Format.FormatBoolean(b)
        End If

        Return [in]

      End Function

      <Description("Boolean flag"), Category("Properties"), DisplayName("Value")>
      Public ReadOnly Property BooleanValue As String
        Get
          ' After a failed parse the grid shows "Invalid" instead of the owner's unchanged value.
          If Not Valid Then Return "Invalid"
          If Me.Owner.Value Then Return "True"
          Return "False"
        End Get
      End Property

      Public Overrides ReadOnly Property Valid As Boolean
        Get
          Return m_valid
        End Get
      End Property

    End Class

#End Region

  End Class
End Namespace
