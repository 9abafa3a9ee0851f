' Bundles an optional print colour, print width, linetype, linetype scale and draw order for a
' Rhino object into an Attributes record, which the outer GH_ObjectDrafting wrapper exposes
' read-only. A Nothing member means the attribute is unset: ToDetails leaves it out, hashing
' counts it as 0, and equality treats two unset members as equal. Write and Read defer to the base
' first and then store or load each member under a fixed key, so the key strings in the two
' methods must stay in step. Colour data can be cast in, producing attributes with only Color set.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports System.Drawing

Namespace Grasshopper.Rhinoceros.Drafting

  <TypeName("Object Drafting Attributes")>
  <TypeDescription("Rhino object drafting attributes")>
  Public NotInheritable Class GH_ObjectDrafting
    Inherits GH_ModelData

    Public Class Attributes
      Inherits GH_ModelData.Attributes
      Implements IEquatable(Of Attributes)

#Region "definitions"
      Private _Color As GH_ObjectDraftingColor
      Private _Linetype As GH_ObjectDraftingLinetype
      ''' <summary>
      ''' LineScale and Order are nullable value types so that an unset value stays distinct from an
      ''' explicit 0.
      ''' </summary>
      Private _LineScale As Double?
      Private _LineWeight As GH_ObjectDraftingLineWeight
      Private _Order As Integer?
#End Region

#Region "properties"

      ''' <summary>
      ''' Builds one line per set member, each indented by two spaces and joined by newlines. With
      ''' nothing set, the result is an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim details As New List(Of String)
        If Color IsNot Nothing Then
          details.Add($"Print Colour = {Color.DisplayName}")
        End If
        If LineWeight IsNot Nothing Then
          details.Add($"Print Width = {LineWeight.DisplayName}")
        End If
        If Linetype IsNot Nothing Then
          details.Add($"Linetype = {Linetype.DisplayName}")
        End If
        If LineScale IsNot Nothing Then
          details.Add($"Linetype Scale = {GH_Format.FormatDouble(LineScale.Value)}")
        End If
        If Order IsNot Nothing Then
          details.Add($"Draw Order = {GH_Format.FormatDouble(Order.Value)}")
        End If
        Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function

      Public Overrides Function GetHashCode() As Integer
        ' XOR of the member hashes, using 0 for each unset member; attributes with every member
        ' unset hash to 0.
        Return (If(Color?.GetHashCode(), 0) Xor If(Linetype?.GetHashCode(), 0) Xor If(LineScale?.GetHashCode, 0) Xor If(LineWeight?.GetHashCode, 0) Xor If(Order?.GetHashCode, 0))
      End Function

      Public Overloads Overrides Function Equals(other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        If Object.ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False
        ' Object.Equals returns True for two Nothing values and otherwise calls the left member's
        ' Equals, so an unset member matches only another unset member.
        Return Object.Equals(Color, other.Color) _
          AndAlso Object.Equals(Linetype, other.Linetype) _
          AndAlso Object.Equals(LineScale, other.LineScale) _
          AndAlso Object.Equals(LineWeight, other.LineWeight) _
          AndAlso Object.Equals(Order, other.Order)
      End Function
#End Region

#Region "properties"

      Public Property Color As GH_ObjectDraftingColor
        Get
          Return _Color
        End Get
        Set
          _Color = Value
        End Set
      End Property

      Public Property Linetype As GH_ObjectDraftingLinetype
        Get
          Return _Linetype
        End Get
        Set
          _Linetype = Value
        End Set
      End Property

      Public Property LineScale() As Double?
        Get
          Return _LineScale
        End Get
        Set
          _LineScale = Value
        End Set
      End Property

      Public Property LineWeight() As GH_ObjectDraftingLineWeight
        Get
          Return _LineWeight
        End Get
        Set
          _LineWeight = Value
        End Set
      End Property

      Public Property Order() As Integer?
        Get
          Return _Order
        End Get
        Set
          _Order = Value
        End Set
      End Property

#End Region

#Region "methods"
      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ObjectDrafting(Me)
      End Function

      ''' <summary>
      ''' The base attributes are written first, and a failure there returns False before any
      ''' drafting key is written.
      ''' </summary>
      Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then
          Return False
        End If
        GH_ModelData.Write(writer, "Color", Color)
        GH_ModelData.Write(writer, "Linetype", Linetype)
        GH_ModelData.Write(writer, "LineScale", LineScale)
        GH_ModelData.Write(writer, "LineWeight", LineWeight)
        GH_ModelData.Write(writer, "Order", Order)
        Return True
      End Function

      ''' <summary>
      ''' Reads the same five keys that Write uses, and only after the base has read successfully.
      ''' </summary>
      Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then
          Return False
        End If
        GH_ModelData.Read(reader, "Color", Color)
        GH_ModelData.Read(reader, "Linetype", Linetype)
        GH_ModelData.Read(reader, "LineScale", LineScale)
        GH_ModelData.Read(reader, "LineWeight", LineWeight)
        GH_ModelData.Read(reader, "Order", Order)
        Return True
      End Function
#End Region

    End Class

#Region "properties"

    ''' <summary>
    ''' One shared instance backs every parameterless construction and is returned as
    ''' DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As Attributes = New Attributes

    ''' <summary>
    ''' Returns what Clone yields, cast to the nested Attributes type.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return CType(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Shadows the base property with the nested type; the getter's cast expects the stored
    ''' attributes to be of this type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = [Value]
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    Public ReadOnly Property Color As GH_ObjectDraftingColor
      Get
        Return Attribs.Color
      End Get
    End Property

    Public ReadOnly Property Linetype As GH_ObjectDraftingLinetype
      Get
        Return Attribs.Linetype
      End Get
    End Property

    Public ReadOnly Property LineScale As Double?
      Get
        Return Attribs.LineScale
      End Get
    End Property

    Public ReadOnly Property LineWeight As GH_ObjectDraftingLineWeight
      Get
        Return Attribs.LineWeight
      End Get
    End Property

    Public ReadOnly Property Order As Integer?
      Get
        Return Attribs.Order
      End Get
    End Property

#End Region

#Region "constructors"
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

#End Region

#Region "operators"

    ''' <summary>
    ''' A Nothing attributes value converts to Nothing instead of an empty wrapper.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(attributes As Attributes) As GH_ObjectDrafting
      If attributes Is Nothing Then Return Nothing
      Return New GH_ObjectDrafting(attributes)
    End Operator

#End Region

#Region "methods"
    Protected Overrides Function CastFrom(source As Object) As Boolean
      ' Only colour data is handled here; everything else goes to the base cast.
      If GetType(GH_Colour).IsAssignableFrom(source.GetType()) Then
        Dim col As Color = CType(source, GH_Colour).Value
        ' Replaces the whole attributes object, so any previous linetype, width, scale or order is
        ' dropped and only Color is set, with col converted to the Color property's type.
        Attribs = New Attributes() With {.Color = col}
        Return True
      End If
      Return MyBase.CastFrom(source)
    End Function
#End Region

  End Class

End Namespace
