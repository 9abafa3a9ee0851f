' Represents where a Rhino object takes its render material from (its layer, its parent or a
' material of its own). The Value structure holds the source and, for object sources only, the
' material. Value carries the equality, hashing, ordering and serialization rules. The class wraps
' one Value, converts to and from it, and returns the shared ByLayer, ByParent or Default instance
' whenever a converted Value matches one. An object source with no stored material reports
' ModelRenderMaterial.Default as its material.
Imports System.Collections.Generic
Imports System.ComponentModel
#If Not RHINO_SDK Then
Imports GH_IO.Serialization
#End If
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Render

''' <summary>
''' Contains render materials for objects that can use layer or parent render materials.
''' </summary>
<TypeName("Object Material")>
<TypeDescription("Rhino object material")>
Public NotInheritable Class ObjectRenderMaterial : Inherits ModelValue

  ''' <summary>
  ''' Scripts receive the Value structure, not this wrapper.
  ''' </summary>
  Protected Friend Overrides Function ScriptVariable() As Object
    Return _Value
  End Function

  <Browsable(False)>
  Public Overrides ReadOnly Property DisplayName As String
    Get
      ' Delegates to Value.ToString, giving By Layer, By Parent, the material's display name, or
      ' Nothing for an undefined source.
      Return _Value.ToString()
    End Get
  End Property

  Public ReadOnly Property Source As Rhino.DocObjects.ObjectMaterialSource
    Get
      Return _Value.Source
    End Get
  End Property

  Public ReadOnly Property Material As ModelRenderMaterial
    Get
      Return _Value.Material
    End Get
  End Property

#Region "Value"
  ''' <summary>
  ''' Holds a value for this class.
  ''' </summary>
  Public Structure Value : Implements IStructuralEquatable, IComparable, IEquatable(Of Value), IEquivatable(Of Value), GH_IO.GH_ISerializable

    ''' <summary>
    ''' Fixes the three canonical values through the widening conversions: the layer and parent
    ''' values carry no material, and Default is an object source holding
    ''' ModelRenderMaterial.Default.
    ''' </summary>
    Shared Sub New()
      _ByLayer = Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer
      _ByParent = Rhino.DocObjects.ObjectMaterialSource.MaterialFromParent
      _Default = ModelRenderMaterial.Default
    End Sub

    Public Shared ReadOnly Property ByLayer As Value
      Get
        Return _ByLayer
      End Get
    End Property
    Private Shared ReadOnly _ByLayer As Value
    Public Shared ReadOnly Property ByParent As Value
      Get
        Return _ByParent
      End Get
    End Property
    Private Shared ReadOnly _ByParent As Value
    Public Shared ReadOnly Property [Default] As Value
      Get
        Return _Default
      End Get
    End Property
    Private Shared ReadOnly _Default As Value

    Public Overrides Function ToString() As String
      Select Case Source
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer : Return "By Layer"
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromParent : Return "By Parent"
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject : Return Material.DisplayName
        Case Else : Return Nothing
      End Select
    End Function

    ''' <summary>
    ''' An undefined source value is ignored, leaving the source at its default field value. For an
    ''' object source the material stays Nothing, and the Material property then falls back to the
    ''' default material.
    ''' </summary>
    Public Sub New(source As Rhino.DocObjects.ObjectMaterialSource)
      If [Enum].IsDefined(GetType(Rhino.DocObjects.ObjectMaterialSource), source) Then
        _Source = source
        If source = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject Then
          _Material = Nothing
        End If
      End If
    End Sub

    Public Sub New(value As ModelRenderMaterial)
      _Source = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject
      _Material = value
    End Sub

    ''' <summary>
    ''' The material is kept only for an object source; for layer or parent sources it is discarded,
    ''' so those values never carry a material.
    ''' </summary>
    Public Sub New(source As Rhino.DocObjects.ObjectMaterialSource, value As ModelRenderMaterial)
      If [Enum].IsDefined(GetType(Rhino.DocObjects.ObjectMaterialSource), source) Then
        _Source = source
        If source = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject Then
          _Material = value
        End If
      End If
    End Sub

    Public Sub Deconstruct(ByRef source As Rhino.DocObjects.ObjectMaterialSource, ByRef value As ModelRenderMaterial)
      source = Me.Source
      value = Me.Material
    End Sub

    ''' <summary>
    ''' Gets the underlying object material source value.
    ''' </summary>
    Public ReadOnly Property Source As Rhino.DocObjects.ObjectMaterialSource
      Get
        Return _Source
      End Get
    End Property
    Private _Source As Rhino.DocObjects.ObjectMaterialSource

    ''' <summary>
    ''' Gets the underlying render material.
    ''' </summary>
    Public ReadOnly Property Material As ModelRenderMaterial
      Get
        ' Object sources never report Nothing, because a missing material reads as
        ' ModelRenderMaterial.Default. Other sources return the stored field, which the
        ' constructors and Read leave as Nothing.
        Select Case Source
          Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject
            Return If(_Material, ModelRenderMaterial.Default)
          Case Else
            Return _Material
        End Select
      End Get
    End Property
    Private _Material As ModelRenderMaterial

    Public Shared Widening Operator CType(source As Rhino.DocObjects.ObjectMaterialSource) As Value
      Return New Value(source)
    End Operator
    Public Shared Widening Operator CType(value As Value) As Rhino.DocObjects.ObjectMaterialSource
      Return value.Source
    End Operator

    Public Shared Widening Operator CType(material As ModelRenderMaterial) As Value
      Return New Value(material)
    End Operator
    Public Shared Widening Operator CType(value As Value) As ModelRenderMaterial
      Return value.Material
    End Operator

    ''' <summary>
    ''' Both overrides route through the IStructuralEquatable members with the default equality
    ''' comparer, so they follow Equivalents rather than the IEquatable overload.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(other, EquivalenceComparisons.DefaultEquality)
    End Function
    Public Overrides Function GetHashCode() As Integer
      Return GetHashCode(EquivalenceComparisons.DefaultEquality)
    End Function
    ''' <summary>
    ''' Hashes the material when there is one and the source otherwise, so layer and parent values
    ''' hash by source alone.
    ''' </summary>
    Public Overloads Function GetHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
      If Material IsNot Nothing Then Return comparer.GetHashCode(Material)
      Return comparer.GetHashCode(Source)
    End Function

    ''' <summary>
    ''' The strict check: the same source, and Object.Equals on the materials with no comparer
    ''' involved. The class's widening operator and its Equals both use this overload.
    ''' </summary>
    Public Overloads Function Equals(other As Value) As Boolean Implements IEquatable(Of Value).Equals
      Return Source = other.Source AndAlso Object.Equals(Material, other.Material)
    End Function
    Public Overloads Function Equals(other As Object, comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
      ' Anything that is not a boxed Value, including Nothing, is unequal; otherwise the comparer
      ' is adapted to an equivalence comparer, and both source and material are compared through
      ' it.
      If other Is Nothing OrElse Not TypeOf other Is Value Then Return False
      Return Equivalents(CType(other, Value), EquivalenceComparisons.AsEquivalenceComparer(comparer))
    End Function
    Friend Function Equivalents(other As Value, comparer As IEquivalenceComparer) As Boolean
      Return comparer.Equivalents(Of Rhino.DocObjects.ObjectMaterialSource)(Source, other.Source) AndAlso
        comparer.Equivalents(Of ModelRenderMaterial)(Material, other.Material)
    End Function
    Private Function IEquivatable_Equivalents(other As Value, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Value).Equivalents
      Return Equivalents(other, comparer)
    End Function

    Public Overloads Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
      ' Throws ArgumentException for Nothing or a non-Value argument rather than ordering it.
      If obj Is Nothing OrElse Not TypeOf obj Is Value Then Throw New ArgumentException
      Return CompareTo(CType(obj, Value))
    End Function
    ''' <summary>
    ''' Orders by source rank first, then by material path using the content-name comparer; layer
    ''' and parent values have Nothing materials, so within each of those sources the paths tie.
    ''' </summary>
    Public Overloads Function CompareTo(other As Value) As Integer
      Dim c As Integer = SourceOrder().CompareTo(other.SourceOrder())
      If c = 0 Then
        Return ModelContentName.Comparer.Compare(Material?.Path, other.Material?.Path)
      End If
      Return c
    End Function
    ''' <summary>
    ''' Ranks, lowest first: an object source whose material is none (0), then layer (1), parent
    ''' (2), other object materials (4), and undefined sources last. For example, By Layer sorts
    ''' after a none material but before any named object material.
    ''' </summary>
    Private Function SourceOrder() As Integer
      Select Case _Source
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer : Return 1
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromParent : Return 2
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject : Return If(Material.IsNone, 0, 4)
        Case Else : Return Integer.MaxValue
      End Select
    End Function

#If Not RHINO_SDK Then
    Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ' Keeps the stored form minimal: the source is omitted when it is MaterialFromLayer, which
      ' Read restores by default, and the material is written only for object sources whose
      ' material is not none.
      If _Source <> Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer Then writer.SetInt32("Source", CInt(_Source))
      If _Source = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject AndAlso Material.IsNone = False Then ModelData.Write(writer, "Material", _Material)
      Return True
    End Function
    Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      Dim storedSource As Integer
      Dim storedMaterial As ModelRenderMaterial = Nothing
      ' The material is read even when the source does not use it, then dropped for non-object
      ' sources. A missing or undefined source becomes MaterialFromLayer, and an object source
      ' with no stored material later reads as the default material.
      If Not reader.TryGetInt32("Source", storedSource) Then storedSource = Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer
      ModelData.Read(reader, "Material", storedMaterial)
      If storedSource = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject Then
        _Source = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject
        _Material = storedMaterial
      Else
        _Source = If([Enum].IsDefined(GetType(Rhino.DocObjects.ObjectMaterialSource), storedSource), CType(storedSource, Rhino.DocObjects.ObjectMaterialSource), Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer)
        _Material = Nothing
      End If
      Return True
    End Function
#End If

  End Structure
#End Region

#Region "Constructors"
  Public Sub New()
  End Sub
  Public Sub New(value As Value)
    _Value = value
  End Sub
  ''' <summary>
  ''' The only instance state; it is set by the constructor or by Read.
  ''' </summary>
  Private _Value As Value
  Public Overrides Function GetHashCode() As Integer
    Return _Value.GetHashCode()
  End Function
  Public Overrides Function Equals(other As Object) As Boolean
    Dim that As ObjectRenderMaterial = TryCast(other, ObjectRenderMaterial)
    ' Returns False for Nothing or any other type; otherwise uses the strict Value.Equals(Value)
    ' overload.
    If TypeOf other IsNot ObjectRenderMaterial Then Return False
    Return that._Value.Equals(_Value)
  End Function
#End Region

#Region "Constants"
  ''' <summary>
  ''' Reading Value.ByLayer and the others here runs Value's shared constructor first, so the
  ''' wrapped values exist before these instances are built.
  ''' </summary>
  Shared Sub New()
    _ByLayer = New ObjectRenderMaterial(Value.ByLayer)
    _ByParent = New ObjectRenderMaterial(Value.ByParent)
    _Default = New ObjectRenderMaterial(Value.Default)
  End Sub
  Friend Shared ReadOnly Property ByLayer As ObjectRenderMaterial
    Get
      Return _ByLayer
    End Get
  End Property
  Private Shared ReadOnly _ByLayer As ObjectRenderMaterial
  Friend Shared ReadOnly Property ByParent As ObjectRenderMaterial
    Get
      Return _ByParent
    End Get
  End Property
  Private Shared ReadOnly _ByParent As ObjectRenderMaterial
  Friend Shared ReadOnly Property [Default] As ObjectRenderMaterial
    Get
      Return _Default
    End Get
  End Property
  Private Shared ReadOnly _Default As ObjectRenderMaterial

  Public Shared Widening Operator CType(data As ObjectRenderMaterial) As Value
    Return data._Value
  End Operator
  Public Shared Widening Operator CType(data As Value) As ObjectRenderMaterial
    ' Interns common values: a Value strictly equal to one of the shared constants returns that
    ' instance, and anything else gets a new wrapper.
    If data.Equals(ByLayer._Value) Then
      Return ByLayer
    ElseIf data.Equals(ByParent._Value) Then
      Return ByParent
    ElseIf data.Equals([Default]._Value) Then
      Return [Default]
    Else
      Return New ObjectRenderMaterial(data)
    End If
  End Operator
#End Region

#Region "System.Object"
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    ' Only a target that can hold a ModelRenderMaterial is handled here; it receives the Material
    ' property, which is Nothing for layer and parent sources. Every other target goes to the base
    ' class.
    If GetType(T).IsAssignableFrom(GetType(ModelRenderMaterial)) Then
      target = DirectCast(CObj(Material), T)
      Return True
    Else
      Return MyBase.CastTo(target)
    End If
  End Function
#End Region

#Region "ModelValue"
  Public Shared Shadows Function Cast(source As Object) As ObjectRenderMaterial
    ' A Value goes through the interning operator. A render material, or a Grasshopper material
    ' passed through MaterialBestGuess, becomes an object-sourced value in a new wrapper that is
    ' not interned. Any other input yields Nothing.
    If TypeOf source Is Value Then
      Return CType(CType(source, Value), ObjectRenderMaterial)
    Else
      Dim renderMaterial As ModelRenderMaterial = TryCast(source, ModelRenderMaterial)
      If renderMaterial IsNot Nothing Then
        Return New ObjectRenderMaterial(CType(renderMaterial, Value))
      Else
        Dim gh_material As GH_Material = TryCast(source, GH_Material)
        If gh_material IsNot Nothing Then
          Return New ObjectRenderMaterial(CType(New ModelRenderMaterial(gh_material.MaterialBestGuess()), Value))
        Else
          Return Nothing
        End If
      End If
    End If
  End Function
#End Region

#Region "IO_SDK"
#If Not RHINO_SDK Then
  Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
    ' Serialization goes through the ModelValue helpers with the Value structure, whose own Write
    ' and Read store the source and the material.
    Return ModelValue.WriteValue(writer, _Value)
  End Function
  Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
    Return ModelValue.ReadValue(reader, _Value)
  End Function
#End If
#End Region

End Class

End Namespace
