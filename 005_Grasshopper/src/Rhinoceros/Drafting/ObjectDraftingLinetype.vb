' Represents a Rhino object's linetype as a value that either defers to the layer or parent, or
' names a specific model linetype. The nested Value structure pairs the source with an optional
' ModelLinetype and provides display text, equality, ordering and serialization. The outer class
' wraps one Value as Grasshopper data and exposes shared By Layer, By Parent and Continuous
' instances. Widening conversions link the source enum, ModelLinetype, Value and the wrapper, and
' Cast builds a wrapper from either a Value or a ModelLinetype.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports Grasshopper.Kernel.Types

Imports GH_IO
Imports GH_IO.Serialization

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting
  <TypeName("Linetype")>
  <TypeDescription("Rhino object linetype")>
  Public NotInheritable Class ObjectDraftingLinetype
    Inherits ModelValue

    ''' <summary>
    ''' Unlike the print width structure, Linetype is returned as stored, so equality and hashing
    ''' see whatever linetype was passed in, even alongside a layer or parent source.
    ''' </summary>
    Public Structure Value
      Implements GH_ISerializable, IComparable

      ''' <summary>
      ''' Created through the widening conversions, so By Layer and By Parent carry no linetype,
      ''' while Continuous is object-sourced and holds ModelLinetype.Continuous.
      ''' </summary>
      Private Shared ReadOnly _ByLayer As Value = ObjectLinetypeSource.LinetypeFromLayer
      Private Shared ReadOnly _ByParent As Value = ObjectLinetypeSource.LinetypeFromParent
      Private Shared ReadOnly _Continuous As Value = ModelLinetype.Continuous

      Public Shared ReadOnly Property ByLayer As Value
        Get
          Return _ByLayer
        End Get
      End Property

      Public Shared ReadOnly Property ByParent As Value
        Get
          Return _ByParent
        End Get
      End Property

      Public Shared ReadOnly Property Continuous As Value
        Get
          Return _Continuous
        End Get
      End Property

      Public Overrides Function ToString() As String
        Select Case Source
          Case ObjectLinetypeSource.LinetypeFromLayer
            Return "By Layer"
          Case ObjectLinetypeSource.LinetypeFromParent
            Return "By Parent"
          Case ObjectLinetypeSource.LinetypeFromObject
            ' An object-sourced value without a linetype displays as Nothing rather than as an
            ' empty name.
            If Linetype Is Nothing Then Return Nothing
            Return Linetype.Path
        End Select
        Return Nothing
      End Function

      Public Sub New(source As ObjectLinetypeSource)
        ' Undefined enum values are ignored, and the structure stays in its zeroed state.
        If [Enum].IsDefined(GetType(ObjectLinetypeSource), source) Then
          _Source = source
          If source = ObjectLinetypeSource.LinetypeFromObject Then _Linetype = Nothing
        End If
      End Sub

      Public Sub New(value As ModelLinetype)
        _Source = ObjectLinetypeSource.LinetypeFromObject
        _Linetype = value
      End Sub

      Public Sub New(source As ObjectLinetypeSource, value As ModelLinetype)
        If [Enum].IsDefined(GetType(ObjectLinetypeSource), source) Then
          _Source = source
          _Linetype = value
        End If
      End Sub

      Public Sub Deconstruct(<Out> ByRef source As ObjectLinetypeSource, <Out> ByRef value As ModelLinetype)
        source = Me.Source
        value = Me.Linetype
      End Sub

      Public ReadOnly Property Source As ObjectLinetypeSource

      Public ReadOnly Property Linetype As ModelLinetype

      Public Shared Widening Operator CType(source As ObjectLinetypeSource) As Value
        Return New Value(source)
      End Operator

      Public Shared Widening Operator CType(value As Value) As ObjectLinetypeSource
        Return value.Source
      End Operator

      Public Shared Widening Operator CType(linetype As ModelLinetype) As Value
        Return New Value(linetype)
      End Operator

      Public Shared Widening Operator CType(value As Value) As ModelLinetype
        Return value.Linetype
      End Operator

      Public Overrides Function GetHashCode() As Integer
        ' Uses the source's hash when no linetype is set, so By Layer and By Parent hash
        ' differently.
        Return If(Linetype?.GetHashCode(), Source.GetHashCode())
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        ' Anything that is not a Value, Nothing included, is never equal.
        Return TypeOf other Is Value AndAlso Equals(DirectCast(other, Value))
      End Function

      Public Overloads Function Equals(other As Value) As Boolean
        ' Linetypes match when Equals on this one returns true, or when both are Nothing; if only
        ' this one is Nothing, the If yields whether the other is Nothing too.
        Return Source = other.Source AndAlso If(Linetype?.Equals(other.Linetype), other.Linetype Is Nothing)
      End Function

      Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf obj IsNot Value Then Throw New ArgumentException()
        Return CompareTo(DirectCast(obj, Value))
      End Function

      Public Function CompareTo(other As Value) As Integer
        ' Same ordering as the print width: By Layer, then By Parent, then object-sourced values,
        ' which are then ordered by the default comparer on their linetypes.
        Dim weight = SourceWeight(_Source).CompareTo(SourceWeight(other._Source))
        If weight <> 0 Then Return weight
        Return Comparer.Default.Compare(Linetype, other.Linetype)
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

      Private Function ISerializable_Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
        ' Mirrors the width serialization: By Layer writes no entries, and the linetype is stored
        ' only for object sources.
        If _Source <> ObjectLinetypeSource.LinetypeFromLayer Then
          writer.SetInt32(NameOf(Source), _Source)
        End If

        If _Source = ObjectLinetypeSource.LinetypeFromObject Then
          ModelData.Write(writer, NameOf(Linetype), _Linetype)
        End If

        Return True
      End Function

      Private Function ISerializable_Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
        Dim sourceValue As Integer = Nothing
        Dim linetypeValue As ModelLinetype = Nothing

        If Not reader.TryGetInt32(NameOf(Source), sourceValue) Then
          sourceValue = ObjectLinetypeSource.LinetypeFromLayer
        End If
        ' The linetype is always read but kept only when the source turns out to be object-based.
        ModelData.Read(reader, NameOf(Linetype), linetypeValue)

        If sourceValue = ObjectLinetypeSource.LinetypeFromObject Then
          _Source = ObjectLinetypeSource.LinetypeFromObject
          _Linetype = linetypeValue
        Else
          ' Unrecognized integers fall back to By Layer, and the linetype is dropped so that
          ' non-object values carry none after loading.
          _Source = If([Enum].IsDefined(GetType(ObjectLinetypeSource), sourceValue), CType(sourceValue, ObjectLinetypeSource), ObjectLinetypeSource.LinetypeFromLayer)
          _Linetype = Nothing
        End If

        Return True
      End Function
    End Structure

    ''' <summary>
    ''' Shared wrappers are built once from the Value presets through the widening conversion
    ''' defined later in this class.
    ''' </summary>
    Private Shared ReadOnly _ByLayer As ObjectDraftingLinetype = ObjectDraftingLinetype.Value.ByLayer
    Private Shared ReadOnly _ByParent As ObjectDraftingLinetype = ObjectDraftingLinetype.Value.ByParent
    Private Shared ReadOnly _Continuous As ObjectDraftingLinetype = ObjectDraftingLinetype.Value.Continuous

    Private _Value As Value

    ''' <summary>
    ''' Any target type that can hold a ModelLinetype receives the stored linetype and the cast
    ''' reports success, even though the linetype is Nothing for values built from a layer or parent
    ''' source alone.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(ModelLinetype)) Then
        target = DirectCast(DirectCast(Linetype, Object), T)
        Return True
      End If
      Return MyBase.CastTo(target)
    End Function

    Public Overrides Function GetHashCode() As Integer
      Return _Value.GetHashCode()
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      Dim item = TryCast(other, ObjectDraftingLinetype)
      Return item IsNot Nothing AndAlso item._Value.Equals(_Value)
    End Function

    Public Sub New()

    End Sub

    Public Sub New(value As Value)
      _Value = value
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Value
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return _Value.ToString()
      End Get
    End Property

    Public ReadOnly Property Source As ObjectLinetypeSource
      Get
        Return _Value.Source
      End Get
    End Property

    Public ReadOnly Property Linetype As ModelLinetype
      Get
        Return _Value.Linetype
      End Get
    End Property

    Friend Shared ReadOnly Property ByLayer As ObjectDraftingLinetype
      Get
        Return _ByLayer
      End Get
    End Property

    Friend Shared ReadOnly Property ByParent As ObjectDraftingLinetype
      Get
        Return _ByParent
      End Get
    End Property

    Friend Shared ReadOnly Property Continuous As ObjectDraftingLinetype
      Get
        Return _Continuous
      End Get
    End Property

    Public Shared Widening Operator CType(data As ObjectDraftingLinetype) As ObjectDraftingLinetype.Value
      Return data._Value
    End Operator

    Public Shared Widening Operator CType(data As ObjectDraftingLinetype.Value) As ObjectDraftingLinetype
      Return New ObjectDraftingLinetype(data)
    End Operator

    ''' <summary>
    ''' Only a Value or a ModelLinetype converts, and a ModelLinetype becomes an object-sourced
    ''' value; any other input, Nothing included, yields Nothing.
    ''' </summary>
    Public Overloads Shared Function Cast(source As Object) As ObjectDraftingLinetype
      If TypeOf source Is Value Then
        Return CType(DirectCast(source, Value), ObjectDraftingLinetype)
      End If

      Dim modelLinetype = TryCast(source, ModelLinetype)
      If modelLinetype IsNot Nothing Then
        Return New ObjectDraftingLinetype(CType(modelLinetype, ObjectDraftingLinetype.Value))
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Hands the wrapped Value to the base helper; the Value's own GH_ISerializable implementation
    ''' above writes the source and the linetype.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      Return WriteValue(writer, _Value)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ReadValue(reader, _Value)
    End Function

  End Class
End Namespace
