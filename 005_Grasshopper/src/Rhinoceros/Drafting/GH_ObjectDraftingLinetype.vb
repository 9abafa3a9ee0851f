' Wraps a Rhino object linetype as a Grasshopper model value. The nested Value structure pairs an
' ObjectLinetypeSource with an optional GH_ModelLinetype, and the outer class exposes that pair to
' parameters, scripts and casts. The linetype matters only when the source is LinetypeFromObject,
' and Read leaves it Nothing for every other source. Data enters through PreferredCast as either a
' wrapped Value or a bare GH_ModelLinetype, and leaves through CastTo and ScriptVariable. It is
' persisted by the structure's GH_ISerializable members, reached through GH_ModelValue.WriteValue
' and ReadValue.
Option Strict On

Imports System.Runtime.CompilerServices

Imports GH_IO.Serialization

Imports Grasshopper.Kernel.Types

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting
''' <summary>
''' Represents an object linetype.
''' </summary>
<TypeName("Linetype")>
<TypeDescription("Rhino object linetype")>
Public NotInheritable Class GH_ObjectDraftingLinetype
  Inherits GH_ModelValue

#Region "Instance Members, Constructor and interfacing with other Types and Goos"
  ''' <summary>
  ''' Represents the inner Linetype of this Goo.
  ''' </summary>
  Private _Value As Value

  ''' <summary>
  ''' Default constructor.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Specifies constructor.
  ''' </summary>
  ''' <param name="value">Underlying Data object.</param>
  Public Sub New(value As Value)
    _Value = value
  End Sub

  Protected Friend Overrides Function ScriptVariable() As Object
    Return _Value
  End Function

  <System.ComponentModel.Browsable(False)>
  Public Overrides ReadOnly Property DisplayName As String
    Get
      Return _Value.ToString()
    End Get
  End Property

  ''' <summary>
  ''' Linetype source for this object
  ''' </summary>
  Public ReadOnly Property Source As ObjectLinetypeSource
    Get
      Return _Value.Source
    End Get
  End Property

  ''' <summary>
  ''' The underlying linetype value
  ''' </summary>
  Public ReadOnly Property Linetype As GH_ModelLinetype
    Get
      Return _Value.Linetype
    End Get
  End Property

  Public Shared Widening Operator CType(data As GH_ObjectDraftingLinetype) As Value
    Return data._Value
  End Operator

  Public Shared Widening Operator CType(data As Value) As GH_ObjectDraftingLinetype
    Return New GH_ObjectDraftingLinetype(data)
  End Operator

  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    'Abuse "is assignable" to "is type T"
    If GetType(T).IsAssignableFrom(GetType(GH_ModelLinetype)) Then
      ' The stored linetype is handed over whatever the source. A By Layer or By Parent value
      ' built from a source alone therefore gives the target Nothing while the cast still reports
      ' success.
      target = CType(CType(Me.Linetype, Object), T)
      Return True
    End If
    Return MyBase.CastTo(target)
  End Function
  ''' <summary>
  ''' Preferred cast method.
  ''' </summary>
  Public Shared Function PreferredCast(source As Object) As GH_ObjectDraftingLinetype
    ' A wrapped Value is used directly.
    If TypeOf source Is Global.System.Nullable(Of Value) Then
      Return CType(CType(source, Global.System.Nullable(Of Value)).GetValueOrDefault, GH_ObjectDraftingLinetype)
    End If
    Dim model As GH_ModelLinetype = TryCast(source, GH_ModelLinetype)
    If model IsNot Nothing Then
      ' A bare linetype becomes an object-sourced Value, which the widening operator then wraps in
      ' a new instance for the return. Every other input yields Nothing.
      Return CType(model, Value)
    End If
    Return Nothing
  End Function

#End Region

#Region "Serialization"

  Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
    Return GH_ModelValue.WriteValue(writer, _Value)
  End Function
  Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
    Return GH_ModelValue.ReadValue(reader, _Value)
  End Function

#End Region

  Public Structure Value
    Implements GH_IO.GH_ISerializable, IComparable

    Private _Source As ObjectLinetypeSource
    ''' <summary>
    ''' This is Nothing unless the source is LinetypeFromObject, except when the two-argument
    ''' constructor is given another source together with a linetype.
    ''' </summary>
    Private _Linetype As GH_ModelLinetype

    Public Shared ReadOnly Property ByLayer As Value = CType(Rhino.DocObjects.ObjectLinetypeSource.LinetypeFromLayer, Value)

    Public Shared ReadOnly Property ByParent As Value = CType(Rhino.DocObjects.ObjectLinetypeSource.LinetypeFromParent, Value)

    ''' <summary>
    ''' Continuous is built through the GH_ModelLinetype widening operator, so unlike ByLayer and
    ''' ByParent it is an object-sourced value.
    ''' </summary>
    Public Shared ReadOnly Property Continuous As Value = CType(GH_ModelLinetype.Continuous, Value)

    Public Overrides Function ToString() As String
      Dim source  = Me.Source
      Select Case source
        Case ObjectLinetypeSource.LinetypeFromLayer
          Return "By Layer"
        Case ObjectLinetypeSource.LinetypeFromParent
          Return "By Parent"
        Case ObjectLinetypeSource.LinetypeFromObject
          ' The linetype's Path is nullable. An object-sourced value with no linetype, or a
          ' linetype with no path, therefore displays as Nothing instead of a name.
          Dim path = Me.Linetype?.Path
          Return If(path.HasValue, CType(path.Value, String), Nothing)
        Case Else
          Return Nothing
      End Select
    End Function

    Public Sub New(source As ObjectLinetypeSource)
      ' An undefined enum value leaves the structure at its default field values.
      If [Enum].IsDefined(GetType(ObjectLinetypeSource), source) Then
        _Source = source
        If source = ObjectLinetypeSource.LinetypeFromObject Then
          _Linetype = Nothing
        End If
      End If
    End Sub

    Public Sub New(value As GH_ModelLinetype)
      _Source = ObjectLinetypeSource.LinetypeFromObject
      _Linetype  = value
    End Sub

    ''' <summary>
    ''' Both parts are stored as given, with no source check on the linetype, so equality and
    ''' hashing see the linetype whatever the source.
    ''' </summary>
    Public Sub New(source As ObjectLinetypeSource, value As GH_ModelLinetype)
      If [Enum].IsDefined(GetType(ObjectLinetypeSource), source) Then
        _Source = source
        _Linetype = value
      End If
    End Sub

    Public Sub Deconstruct(ByRef source As ObjectLinetypeSource, ByRef value As GH_ModelLinetype)
      source = Me.Source
      value = Me.Linetype
    End Sub

    Public ReadOnly Property Source As ObjectLinetypeSource
      Get
        Return _Source
      End Get
    End Property

    Public ReadOnly Property Linetype As GH_ModelLinetype
      Get
        Return _Linetype
      End Get
    End Property

    Public Shared Widening Operator CType(source As ObjectLinetypeSource) As Value
      Return New Value(source)
    End Operator

    Public Shared Widening Operator CType(value As Value) As ObjectLinetypeSource
      Return value.Source
    End Operator

    Public Shared Widening Operator CType(color As GH_ModelLinetype) As Value
      Return New Value(color)
    End Operator

    Public Shared Widening Operator CType(value As Value) As GH_ModelLinetype
      Return value.Linetype
    End Operator
    
    Public Overrides Function GetHashCode() As Integer
      ' Equal values have equal sources and equal linetypes. Hashing the linetype when there is
      ' one, and the source otherwise, therefore stays consistent with Equals.
      If Me.Linetype IsNot Nothing Then
        Return Me.Linetype.GetHashCode()
      End If
      Return Me.Source.GetHashCode()
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      Return TypeOf other Is Value AndAlso Me.Equals(CType(other, Value))
    End Function

    Public Overloads Function Equals(other As Value) As Boolean
      If Me.Source <> other.Source Then
          Return False
      End If

      ' Two values without linetypes are equal when their sources match; otherwise the linetype's
      ' own Equals decides.
      If Me.Linetype IsNot Nothing Then
          Return Me.Linetype.Equals(other.Linetype)
      Else
          Return other.Linetype Is Nothing
      End If
    End Function

    Public Overloads Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
      If TypeOf obj IsNot Value Then
          Throw New ArgumentException()
      End If

      Return Me.CompareTo(CType(obj, Value))
    End Function

    Public Overloads Function CompareTo(other As Value) As Integer
      ' By Layer ranks first, then By Parent, then object-sourced values, which are then ordered
      ' by linetype.
      Dim sourcecmp = SourceWeight(_Source).CompareTo(SourceWeight(other._Source))
      If sourcecmp <> 0 Then
          Return sourcecmp
      End If

      ' Comparer.Default puts Nothing before any linetype. Otherwise it relies on the linetype
      ' implementing IComparable and throws ArgumentException if neither side does.
      Return System.Collections.Comparer.Default.Compare(Me.Linetype, other.Linetype)
    End Function

    Private Shared Function SourceWeight(source As ObjectLinetypeSource) As Integer
      Select Case source
        Case ObjectLinetypeSource.LinetypeFromLayer
          Return 0
        Case ObjectLinetypeSource.LinetypeFromParent
          Return 1
        Case Else
          Return Integer.MaxValue
      End Select
    End Function

    Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ' The Source entry is skipped for LinetypeFromLayer because Read falls back to layer when
      ' the entry is missing.
      If _Source <> ObjectLinetypeSource.LinetypeFromLayer Then writer.SetInt32("Source", CInt(_Source))

      If _Source = ObjectLinetypeSource.LinetypeFromObject Then
        ' The linetype is written only for object sources, so a By Layer value leaves no entries
        ' at all.
        GH_ModelData.Write(writer, "Linetype", _Linetype)
      End If

      Return True
    End Function

    Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      Dim src As Int32  = 0
      Dim ltp As GH_ModelLinetype = Nothing

      If Not reader.TryGetInt32("Source", src) Then
        src = CInt(ObjectLinetypeSource.LinetypeFromLayer)
      End If

      ' The linetype is always read, but it is kept only for an object source.
      GH_ModelData.Read(reader, "Linetype", ltp)

      If src = ObjectLinetypeSource.LinetypeFromObject Then
        _Source = ObjectLinetypeSource.LinetypeFromObject
        _Linetype = ltp
      Else
        ' An unknown integer maps to layer instead of producing an undefined source. Any linetype
        ' read alongside a non-object source is discarded.
        If [Enum].IsDefined(GetType(ObjectLinetypeSource), src) Then
          _Source = CType(src, ObjectLinetypeSource)
        Else
          _Source = ObjectLinetypeSource.LinetypeFromLayer
        End If
        _Linetype = Nothing
      End If

      Return True
    End Function
  End Structure
End Class
End Namespace
