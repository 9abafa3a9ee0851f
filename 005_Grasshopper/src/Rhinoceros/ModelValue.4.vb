' Supplies the shared behaviour of Rhino model values: cloning, tooltip and display text, equality
' and ordering hooks, type metadata read from attributes, and serialization helpers for
' structures. Duplicate and the ICloneable path both go through the overridable Clone, so
' overriding Clone changes both. CastTo and CastFrom refuse every conversion and EmitProxy returns
' Nothing, so a derived type must override CastTo to support casts. The type name and description
' come from attributes on the runtime type.
Imports Grasshopper.Kernel

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params

Imports GH_IO
Imports GH_IO.Serialization

Imports Rhino.DocObjects
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Represents a rhinoceros model value.
  ''' </summary>
  ''' You may use the WriteValue() and ReadValue() shared functions for serialization.
  ''' <see cref="WriteValue(Of T)(GH_IO.Serialization.GH_IWriter, ByRef T)"/>
  ''' <see cref="ReadValue(Of T)(GH_IO.Serialization.GH_IReader, ByRef T)"/>
  <TypeName("Model Value")>
  <TypeDescription("A Rhino model value")>
  Partial Public MustInherit Class ModelValue
    Implements IGH_ModelData
    Implements ICloneable


    Friend Sub New()
    End Sub

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so reference fields are shared between the original
    ''' and the copy.
    ''' </summary>
    Protected Overridable Function Clone() As Object
      Return MemberwiseClone()
    End Function
    Private Function IGH_ModelData_Clone() As Object Implements ICloneable.Clone
      Return Clone()
    End Function
    Public Overridable Function TooltipString() As String Implements IGH_Goo.ToString
      ' For example, a type name "Model Value" with display name "Layer 1" gives "Model Value :
      ' Layer 1", while a blank or whitespace display name leaves just the type name.
      Dim result = TypeName

      If (Not String.IsNullOrWhiteSpace(DisplayName)) Then
        result &= $" : {DisplayName}"
      End If

      Return result
    End Function

    Private Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      Return DirectCast(Clone(), ModelValue)
    End Function

    Private Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function

    Private Function IEquatable_Equals(other As IGH_ModelData) As Boolean Implements IEquatable(Of IGH_ModelData).Equals
      Dim model = TryCast(other, ModelValue)

      ' Null is rejected first and identity then short-circuits to True; only after that does
      ' comparison fall to Equals on the value cast to ModelValue.
      If other Is Nothing Then
        Return False
      End If

      If ReferenceEquals(Me, other)
        Return True
      End If

      Return Equals(model)
    End Function

    Private Function CompareTo(other As IGH_ModelData) As Integer Implements IComparable(Of IGH_ModelData).CompareTo
      Dim model = TryCast(other, ModelData)

      ' Any other that is not a ModelData counts as smaller, since returning 1 places this
      ' instance after it.
      If model Is Nothing Then
        Return 1
      End If

      ' Ordinal comparison orders by character code, so "B" sorts before "a", and equal names give
      ' 0.
      Return String.Compare(DisplayName, model.DisplayName, StringComparison.Ordinal)
    End Function

    Public Overridable ReadOnly Property TypeName As String Implements IGH_ModelData.TypeName
      Get
        ' The attribute is looked up on the runtime type with inheritance, so a subclass without
        ' its own attribute reports the base class's name.
        Return Me.GetType().GetCustomAttribute(Of TypeNameAttribute)().TypeName
      End Get
    End Property

    Protected ReadOnly Property TypeDescription As String
      Get
        Return Me.GetType().GetCustomAttribute(Of TypeDescriptionAttribute)().TypeDescription
      End Get
    End Property

    Public Overridable ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
      Get
        Return True
      End Get
    End Property

    Protected Overridable ReadOnly Property IsValidWhyNot() As String
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Returns False and leaves target at its default value.
    ''' </summary>
    Public Overridable Function CastTo(Of T)(<Out> ByRef target As T) As Boolean Implements IGH_Goo.CastTo
      Return False
    End Function

    <Obsolete("Please use Cast method.")>
    Private Function CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
      Return False
    End Function

    ''' <summary>
    ''' Passing the structure ByRef lets its Write and Read run on the caller's own variable, so
    ''' whatever Read assigns lands in the caller's value rather than in a copy.
    ''' </summary>
    Protected Friend Shared Function WriteValue(Of T As {Structure, GH_ISerializable})(ByVal writer As GH_IWriter, <[In]> ByRef serializable As T) As Boolean
      Return serializable.Write(writer)
    End Function
    Protected Friend Shared Function ReadValue(Of T As {Structure, GH_ISerializable})(ByVal reader As GH_IReader, <Out> ByRef serializable As T) As Boolean
      Return serializable.Read(reader)
    End Function

    ''' <summary>
    ''' ToString gives only the display name, while TooltipString prepends the type name.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return DisplayName
    End Function

    Private Class Proxy : Inherits GH_GooProxy(Of ModelValue)

      Public Sub New(owner As ModelValue)
        MyBase.New(owner)
      End Sub

      ''' <summary>
      ''' The proxy formats its owner by display name alone.
      ''' </summary>
      Public Overrides Function FormatInstance() As String
        Return Owner.DisplayName
      End Function

    End Class

  End Class
End Namespace
