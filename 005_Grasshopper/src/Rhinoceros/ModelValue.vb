Imports System.Reflection
Imports System.Runtime.InteropServices

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params

Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Serves as a base template for all Grasshopper Rhino model values.
  ''' </summary>
  <TypeName("Model Value"), TypeDescription("A Rhino model value")>
  Partial Public MustInherit Class ModelValue
    Implements IGH_ModelData, ICloneable
#Region "Personal Serialization Protocol"
    ''' <summary>
    ''' Formats a model value for the proxy display using only its display name.
    ''' </summary>
    Private Class Proxy
      Inherits GH_GooProxy(Of ModelValue)

      Public Sub New(ByVal owner As ModelValue)
        MyBase.New(owner)
      End Sub

      Public Overrides Function FormatInstance() As String
        Return Owner.DisplayName
      End Function
    End Class

#End Region

    ''' <summary>
    ''' Friend keeps construction and subclassing inside this assembly.
    ''' </summary>
    Friend Sub New()
    End Sub

#Region "ICloneable Members"

    ''' <summary>
    ''' MemberwiseClone is shallow, so reference-typed fields are shared between the original and
    ''' the copy. Subclasses with mutable reference state should override this.
    ''' </summary>
    Protected Overridable Function Clone() As Object
      Return MyBase.MemberwiseClone()
    End Function
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
      Return Clone()
    End Function

#End Region

#Region "IGH_Goo Members"
    ''' <summary>
    ''' Type name "Model Value" with display name "Layer 1" gives "Model Value : Layer 1". A blank
    ''' display name leaves just the type name.
    ''' </summary>
    Public Overridable Function TooltipString() As String
      Dim str As String = TypeName
      If Not String.IsNullOrWhiteSpace(DisplayName) Then
        str += String.Format(" : {0}", DisplayName)
      End If
      Return str
    End Function
    ''' <summary>
    ''' The goo string carries the type name, while Object.ToString below returns only the display
    ''' name.
    ''' </summary>
    Private Function IGH_Goo_ToString() As String Implements Kernel.Types.IGH_Goo.ToString
      Return TooltipString()
    End Function
    Public Overrides Function ToString() As String
      Return DisplayName
    End Function

    ''' <summary>
    ''' Duplicate goes through the overridable Clone, so subclass overrides also shape duplicates.
    ''' </summary>
    Private Function IGH_Goo_Duplicate() As IGH_Goo Implements Kernel.Types.IGH_Goo.Duplicate
      Return DirectCast(Clone(), ModelValue)
    End Function
    Private Function IGH_Goo_EmitProxy() As IGH_GooProxy Implements Kernel.Types.IGH_Goo.EmitProxy
      Return Nothing
    End Function

    Private Function IEquatable_Equals(ByVal other As Grasshopper.Rhinoceros.Params.IGH_ModelData) As Boolean Implements IEquatable(Of IGH_ModelData).Equals
      Dim t As ModelValue = TryCast(other, ModelValue)
      If other Is Nothing Then
        Return False
      End If
      If ReferenceEquals(Me, other) Then
        Return True
      End If
      Return Me.Equals(t)
    End Function
    ''' <summary>
    ''' Anything that is not ModelData, including Nothing, sorts before this value. Names compare
    ''' ordinally, so case matters and culture is ignored.
    ''' </summary>
    Private Function IComparable_CompareTo(ByVal other As Grasshopper.Rhinoceros.Params.IGH_ModelData) As Integer Implements IComparable(Of IGH_ModelData).CompareTo
      Dim md As ModelData = TryCast(other, ModelData)
      If md Is Nothing Then
        Return 1
      End If
      Return String.Compare(DisplayName, md.DisplayName, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Gives access to the type attribute applied to this class.
    ''' </summary>
    Public Overridable ReadOnly Property TypeName As String Implements Kernel.Types.IGH_Goo.TypeName
      Get
        ' Needs a TypeNameAttribute on the runtime type or one it inherits. If none is found, this
        ' member access throws.
        Return Me.GetType().GetCustomAttribute(Of TypeNameAttribute)().TypeName
      End Get
    End Property
    ''' <summary>
    ''' Gives access to the type attribute applied to this class.
    ''' </summary>
    Protected ReadOnly Property TypeDescription As String Implements Kernel.Types.IGH_Goo.TypeDescription
      Get
        ' Same rule as TypeName, for TypeDescriptionAttribute.
        Return Me.GetType().GetCustomAttribute(Of TypeDescriptionAttribute)().TypeDescription
      End Get
    End Property
    ''' <summary>
    ''' Gets a value indicating whether or not this Goo contains valid data.
    ''' </summary>
    Public Overridable ReadOnly Property IsValid As Boolean Implements Kernel.Types.IGH_Goo.IsValid
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Returns a string explaining why a Goo instance might be invalid.
    ''' The general rule is null for IsValid = true and non-null for IsValid = false.
    ''' </summary>
    Protected Overridable ReadOnly Property IsValidWhyNot As String Implements Kernel.Types.IGH_Goo.IsValidWhyNot
      Get
        ' Nothing here matches IsValid always being True, so overrides should change both
        ' together.
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' The name shown for this value.
    ''' </summary>
    Public MustOverride ReadOnly Property DisplayName As String Implements IGH_ModelData.DisplayName
    ''' <summary>
    ''' The value handed to scripts.
    ''' </summary>
    Protected Friend Overridable Function ScriptVariable() As Object Implements Kernel.Types.IGH_Goo.ScriptVariable
      Return Me
    End Function
    Protected Friend MustOverride Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
    Protected Friend MustOverride Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read

#End Region

#Region "IGH_ModelData Members"
    ''' <summary>
    ''' The base value converts to no type, and target is left as the caller passed it.
    ''' </summary>
    Public Overridable Function CastTo(Of T)(<Out> ByRef target As T) As Boolean Implements IGH_ModelData.CastTo
      Return False
    End Function
#End Region

    ''' <summary>
    ''' No-one should call this function. Meaning: Don't Call This Function.
    ''' </summary>
    <Obsolete("Please use Cast method.")>
    Private Function CastFrom(ByVal source As Object) As Boolean Implements Kernel.Types.IGH_Goo.CastFrom
      Return False
    End Function

#Region "Protected Serialization Helpers"
    ''' <summary>
    ''' ByRef avoids copying the structure, so Write runs on the caller's variable.
    ''' </summary>
    Protected Friend Shared Function WriteValue(Of T As {Structure, GH_ISerializable})(ByVal writer As GH_IWriter, <[In]> ByRef serializable As T) As Boolean
      Return serializable.Write(writer)
    End Function
    ''' <summary>
    ''' Read fills the caller's structure in place through ByRef.
    ''' </summary>
    Protected Friend Shared Function ReadValue(Of T As {Structure, GH_ISerializable})(ByVal reader As GH_IReader, <Out> ByRef serializable As T) As Boolean
      Return serializable.Read(reader)
    End Function
#End Region

  End Class


End Namespace
